''' <summary>
''' Builds an OZFormatter either from the options form's selected norm and mask text, or from a
''' GAEBInfo XML element whose child element names are formatter type names. In the XML path each
''' child replaces the previous result, so the last child wins. Nothing is returned for an unmatched
''' index or a different root element.
''' </summary>
Public Class OZFormatterFabrik
    Public Shared Function NewOZFormatter(ByRef frmOptionsForm As frmOptions) As OZFormatter
        ' Only index 2 also passes the form's numeric mask and alignment; any other index,
        ' including -1, yields Nothing.
        Select Case frmOptionsForm.cbxNorm.SelectedIndex
            Case 0
                Return New OZFormatter90(frmOptionsForm.lblMaske.Text)
            Case 1
                Return New OZFormatter2000(frmOptionsForm.lblMaske.Text)
            Case 2
                Return New OZFormatter2000XML(frmOptionsForm.lblMaske.Text, frmOptionsForm.GetMaskeNum, frmOptionsForm.GetMaskeAlign)
            Case Else
                Return Nothing
        End Select
    End Function

    Public Shared Function NewOZFormatter(ByRef reader As System.Xml.XmlReader) As OZFormatter
        Dim result As OZFormatter = Nothing

        If reader.MoveToContent() = Xml.XmlNodeType.Element AndAlso reader.LocalName = "GAEBInfo" Then
            reader.Read()
            While reader.MoveToContent() = Xml.XmlNodeType.Element
                Dim formatterType As System.Type = System.Type.GetType(reader.LocalName)
                ' Rejects names that resolve to no type or to a type not assignable to
                ' OZFormatter.
                If formatterType Is Nothing OrElse Not GetType(OZFormatter).IsAssignableFrom(formatterType) Then
                    Throw New InvalidCastException()
                End If
                ' The formatter reads its own element's content.
                result = CType(formatterType.Assembly.CreateInstance(reader.LocalName), OZFormatter)
                result.ReadXml(reader)
                ' Advances the reader so the loop can look for another sibling element; it stops
                ' at the first non-element content.
                reader.Read()
            End While
        End If

        Return result
    End Function
End Class
