''' <summary>
''' Diese Klasse sorgt für die Summierung nach Blättern egal welche Attribute für die Blätter gesetzt sind.
''' </summary>
Public Class SummiereBlatt
    Inherits Datenauswertung

    Sub New(ByRef i_datensammlung As AbstrakteDatensammlung)
        MyBase.New(i_datensammlung)
    End Sub

    Protected Overrides Sub AendereAttribute(ByRef i_pos As AuswertePosition)
        'Entferne Attribut BlattNummer
        i_pos.EntferneAttribut(GetType(AttributBlattNummer))

        'Entferne Attribut BlattNummerSchlüssel
        i_pos.EntferneAttribut(GetType(AttributBlattNummerSchlüssel))

        'Entferne Attribut Spalte
        i_pos.EntferneAttribut(GetType(AttributSpalte))

        'Entferne Attribut Zeile
        i_pos.EntferneAttribut(GetType(AttributZeile))
    End Sub

    Protected Overrides Function Zwischensumme() As Boolean
        Return False
    End Function
End Class

''' <summary>
''' Diese Klasse sorgt für die Zwischensumme nach Blättern egal welche Attribute für die Blätter gesetzt sind.
''' </summary>
Public Class ZwischenSummiereBlatt
    Inherits SummiereBlatt

    Sub New(ByRef i_datensammlung As AbstrakteDatensammlung)
        MyBase.New(i_datensammlung)
    End Sub

    Protected Overrides Function Zwischensumme() As Boolean
        Return True
    End Function
End Class

''' <summary>
''' Diese Klasse sorgt für die Summierung nach Blätter, Zeile und Spalte egal welche Attribute für die Blätter gesetzt sind.
''' </summary>
Public Class SummiereZeileSpalte
    Inherits Datenauswertung

    Sub New(ByRef i_datensammlung As AbstrakteDatensammlung)
        MyBase.New(i_datensammlung)
    End Sub

    Protected Overrides Sub AendereAttribute(ByRef i_pos As AuswertePosition)
        'Entferne Attribut Zeile
        i_pos.EntferneAttribut(GetType(AttributZeile))

        'Entferne Attribut Spalte
        i_pos.EntferneAttribut(GetType(AttributSpalte))
    End Sub

    Protected Overrides Function Zwischensumme() As Boolean
        Return False
    End Function
End Class

''' <summary>
''' Diese Klasse sorgt für die Summierung nach Blätter und Zeile egal welche Attribute für die Blätter gesetzt sind.
''' </summary>
Public Class SummiereZeile
    Inherits Datenauswertung

    Sub New(ByRef i_datensammlung As AbstrakteDatensammlung)
        MyBase.New(i_datensammlung)
    End Sub

    Protected Overrides Sub AendereAttribute(ByRef i_pos As AuswertePosition)
        'Entferne Attribut Zeile
        i_pos.EntferneAttribut(GetType(AttributZeile))
    End Sub

    Protected Overrides Function Zwischensumme() As Boolean
        Return False
    End Function
End Class

''' <summary>
''' Diese Klasse sorgt für die Summierung nach Blätter und Spalte egal welche Attribute für die Blätter gesetzt sind.
''' </summary>
Public Class SummiereSpalte
    Inherits Datenauswertung

    Sub New(ByRef i_datensammlung As AbstrakteDatensammlung)
        MyBase.New(i_datensammlung)
    End Sub

    Protected Overrides Sub AendereAttribute(ByRef i_pos As AuswertePosition)
        'Entferne Attribut Spalte
        i_pos.EntferneAttribut(GetType(AttributSpalte))
    End Sub

    Protected Overrides Function Zwischensumme() As Boolean
        Return False
    End Function
End Class

''' <summary>
''' Diese Klasse sorgt für die Zwischensumme nach Blätter, Zeile und Spalte.
''' </summary>
Public Class ZwischenSummiereZeileSpalte
    Inherits SummiereZeileSpalte

    Sub New(ByRef i_datensammlung As AbstrakteDatensammlung)
        MyBase.New(i_datensammlung)
    End Sub

    Protected Overrides Function Zwischensumme() As Boolean
        Return True
    End Function
End Class
