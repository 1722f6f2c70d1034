Imports System.Text
Imports System.Security.Cryptography

''' <summary>
''' Singleton that decides whether the program may run. It accepts a copy-protection device, a
''' stored unlock key, or a trial period whose expiry date and last-start date are kept encrypted
''' and hex-encoded in the registry.
''' </summary>
Public Class Freischaltung
  Private Const m_ablaufdatumHashString As String = "Ablaufdatum Software"
  Private Const m_LSdatumHashString As String = "Datum Letzter Start"
  ''' <summary>
  ''' Holds the registry application name. It and the next three fields are stored as MD5 hex
  ''' strings, set in the constructor, rather than as readable names.
  ''' </summary>
  Private m_regProgrammName As String
  Private m_regAllgemein As String
  Private m_regAblaufdatum As String
  Private m_regAblaufdatumSchlüssel As String
  Private m_unbegrenztFreigeschaltet As Boolean = False
  ''' <summary>
  ''' Used as the GetSetting default and compared against the stored value to tell "nothing stored"
  ''' apart from a written date. Because it is not hex, it can never be a written value.
  ''' </summary>
  Private Const m_stdDatumKeinSchlüssel As String = "01.01.1900"

  ''' <summary>
  ''' This one instance encrypts and decrypts every stored date, so the expiry and last-start values
  ''' depend on the same key object.
  ''' </summary>
  Dim key As New DESCryptoServiceProvider

  Private Shared m_instance As Freischaltung
  ''' <summary>
  ''' Twelve fixed values that SucheDongle passes to SglAuthent.
  ''' </summary>
  Private AuthentCode(11) As Integer

  Private Sub New()
    m_regProgrammName = GeneriereHash("Aufmaß EPIC Version 2.0 2011")
    m_regAllgemein = GeneriereHash("Allgemein")
    m_regAblaufdatum = GeneriereHash("AblaufdatumProgramm")
    m_regAblaufdatumSchlüssel = GeneriereHash("AblaufSchlüssel")
    ' The unlimited-unlock state is read only once, here. Afterwards only PrüfeFreischaltschlüssel
    ' changes it in memory.
    m_unbegrenztFreigeschaltet = PrüfeFreischaltungRegistry()
    AuthentCode(0) = -392723016
    AuthentCode(1) = -719636051
    AuthentCode(2) = 1031469636
    AuthentCode(3) = 1398511761
    AuthentCode(4) = 168720670
    AuthentCode(5) = -1671841035
    AuthentCode(6) = -804464948
    AuthentCode(7) = -1363087144
    AuthentCode(8) = 505125873
    AuthentCode(9) = 995109621
    AuthentCode(10) = -236066291
    AuthentCode(11) = 901542315
  End Sub

  Public Shared Function GetInstance() As Freischaltung
    ' Locking on the type makes concurrent first calls share one instance instead of each building
    ' its own.
    SyncLock (GetType(Freischaltung))
      If (m_instance Is Nothing) Then
        m_instance = New Freischaltung()
      End If
    End SyncLock
    Return (m_instance)
  End Function

  ''' <summary>
  ''' gibt zurück, ob ein Kopierschutz installiert ist, dabei reicht aber auch ein angestecketer USB-Stick zur Freischaltung nicht aus
  ''' </summary>
  Public Function SucheDongle() As Boolean
    Dim DogFeatureID As Long

    ' The code treats zero from SglAuthent as success. Any other value means no device.
    DogFeatureID = CLng(SglAuthent(AuthentCode))
    If Not (DogFeatureID = 0) Then
      Return False
    ElseIf Not SglSearchLock(2) = 0 Then
      Return False
    Else
      Return True
    End If
  End Function

  ''' <summary>
  ''' Hashes the UTF-16 bytes of the text with MD5. The 16 hash bytes become 32 uppercase hex
  ''' characters.
  ''' </summary>
  Public Shared Function GeneriereHash(ByRef i_str As String) As String
    Dim textbytes() As Byte = System.Text.Encoding.Unicode.GetBytes(i_str)
    Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider
    Dim hashbytes() As Byte = md5.ComputeHash(textbytes)
    Return ByteToHexString(hashbytes)
  End Function

  ''' <summary>
  ''' Two lowercase hex digits per byte, uppercased at the end. For example, {10, 255} gives "0AFF".
  ''' </summary>
  Private Shared Function ByteToHexString(ByRef i_byte() As Byte) As String
    Dim str As String = ""
    For Each b As Byte In i_byte
      str &= b.ToString("x2")
    Next
    Return str.ToUpper
  End Function

  ''' <summary>
  ''' Inverse of ByteToHexString and expects an even number of hex digits. For example, "0AFF" gives
  ''' index 0 = 10 and index 1 = 255.
  ''' </summary>
  Private Shared Function HexStringToByte(ByRef i_str As String) As Byte()
    Dim byt As Byte
    Dim bytResult(CInt(i_str.Length() / 2) - 1) As Byte
    For i As Integer = 0 To i_str.Length - 1 Step 2
      byt = Convert.ToByte(CInt("&H" & i_str.Substring(i, 2)))
      bytResult(CInt(i / 2)) = byt
    Next
    Return bytResult
  End Function

  ''' <summary>
  ''' schaut zunächst ob ein Dongle installiert ist. Wenn nicht kontrolliert er, ob Ablaufdatum gesetzt ist und ob es noch gültig ist.
  ''' ist das Programm freigeschaltet, dann bleibt, es für immer freigeschaltet und wird bei einer Manipulation des Ablaufdatums ungültig
  ''' </summary>
  Public Function IstFreigeschaltet() As Boolean
    Try
      If SucheDongle() Then
        Return True
      End If
    Catch ex As Exception
      ' A failure in the device check is only reported. Control falls through to the key and trial
      ' checks.
      Nachrichtensteuerung.GetInstance.SendeNutzerNachricht("Dongleunterstützung nicht installiert", Nachrichtensteuerung.NachrichtenStil.Fehler)
    End Try

    Try
      If IstUnbegrenztFreigeschaltet() Then
        Return True
      End If
      ' überprüfe ob Ablaufdatum überschritten ist
      Dim decryptedString As String = GetSetting(m_regProgrammName, m_regAllgemein, "LS", m_stdDatumKeinSchlüssel)
      Dim datumLetztesStart As DateTime = Convert.ToDateTime(CryptoMemoryStream.Decrypt(HexStringToByte(decryptedString), key))
      ' Both today ≤ expiry and last start ≤ today must hold. For example, with expiry 31.03, last
      ' start 14.03 and today 15.03, this returns True. If the clock is set back to 10.03, it
      ' returns False. With no stored expiry, the 1900 default makes the first test fail.
      If DateTime.Compare(DateTime.Today, GetAblaufDatum()) <= 0 AndAlso DateTime.Compare(datumLetztesStart, DateTime.Today) <= 0 Then
        Return True
      End If
      Return False
    Catch ex As Exception
      Nachrichtensteuerung.GetInstance.SendeDebugNachricht("Exception in IstFreigeschaltet: ", ex.Message, Nachrichtensteuerung.NachrichtenStil.Hinweis)
      Return False
    End Try
  End Function

  Public Function IstUnbegrenztFreigeschaltet() As Boolean
    Return m_unbegrenztFreigeschaltet
  End Function

  Private Function PrüfeFreischaltungRegistry() As Boolean
    Dim nutzer As String = GetSetting("Aufmassmodul2", "Freischaltung", "APBenutzer", "")
    Dim firma As String = GetSetting("Aufmassmodul2", "Freischaltung", "Firma", "")
    Dim schlüssel As String = GetSetting("Aufmassmodul2", "Freischaltung", "Schlüssel", "")
    Return PrüfeFreischaltung(nutzer, firma, schlüssel)
  End Function

  Private Function PrüfeFreischaltung(ByVal i_nutzer As String, ByVal i_firma As String, ByVal i_schlüssel As String) As Boolean
    Try
      ' The entered key is trimmed and uppercased, which matches the uppercase hash. So the key's
      ' case does not matter, while user and company are lowercased before hashing.
      Dim eingeschlüssel As String = i_schlüssel.Trim.ToUpper
      Dim freischlüssel As String = i_nutzer.Trim.ToLower & "amV2Jas64" & i_firma.Trim.ToLower
      Return eingeschlüssel = GeneriereHash(freischlüssel)
    Catch ex As Exception
      Nachrichtensteuerung.GetInstance.SendeNutzerNachricht("Bei der Prüfung des Schlüssels ist ein Fehler aufgetreten: " + ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Argument order here is key, user, company, unlike PrüfeFreischaltung.
  ''' </summary>
  Public Function PrüfeFreischaltschlüssel(ByVal i_schlüssel As String, ByVal i_nutzer As String, ByVal i_firma As String) As Boolean
    Try
      If Not PrüfeFreischaltung(i_nutzer, i_firma, i_schlüssel) Then
        Return False
      Else
        'Rückgabe der Tage als i_nutzer#tage
        If (InStr(1, i_nutzer, "#") <> 0) Then
          Dim splitt As String() = Split(i_nutzer, "#", 2)
          If (Not (splitt(1) = "")) Then
            'überschreibt alles
            SchreibeAblaufdatumOverwrite(CInt(splitt(1)))
            Return True
          Else
            SchreibeFreischaltung(i_nutzer, i_firma, i_schlüssel)
            m_unbegrenztFreigeschaltet = True
            Return True
          End If
        Else
          SchreibeFreischaltung(i_nutzer, i_firma, i_schlüssel)
          m_unbegrenztFreigeschaltet = True
          Return True
        End If
      End If
    Catch ex As Exception
      Nachrichtensteuerung.GetInstance.SendeNutzerNachricht("Bei der Prüfung des Schlüssels ist ein Fehler aufgetreten: " + ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Schreibt ein Datum, welches angibt, bis zu welchem Tag die Software verwendet werden kann
  ''' </summary>
  ''' <param name="days">Anzahl der Tage ab heute, die die Software verwendet werden kann</param>
  Public Sub SchreibeAblaufdatum(ByVal days As Integer)
    ' select ablaufdatum
    Dim datum As DateTime = DateTime.Today
    ' Negative days give a date in the past, which makes the trial check fail.
    datum = datum.AddDays(days)
    ' The short date uses the current culture, and readers parse it back with Convert.ToDateTime
    ' under that culture.
    Dim datumString As String = datum.ToShortDateString
    ' Writes only when no expiry exists yet, so an existing trial date is never extended here.
    ' SchreibeAblaufdatumOverwrite always writes.
    If (GetSetting(m_regProgrammName, m_regAllgemein, m_regAblaufdatum, m_stdDatumKeinSchlüssel) = m_stdDatumKeinSchlüssel) Then
      SaveSetting(m_regProgrammName, m_regAllgemein, m_regAblaufdatum, ByteToHexString(CryptoMemoryStream.Encrypt(datumString, key)))
    End If
  End Sub

  Public Sub SchreibeAblaufdatumOverwrite(ByVal days As Integer)
    ' select ablaufdatum
    Dim datum As DateTime = DateTime.Today
    datum = datum.AddDays(days)
    Dim datumString As String = datum.ToShortDateString
    SaveSetting(m_regProgrammName, m_regAllgemein, m_regAblaufdatum, ByteToHexString(CryptoMemoryStream.Encrypt(datumString, key)))

  End Sub

  Private Sub SchreibeFreischaltung(ByRef i_benutzer As String, ByRef i_firma As String, ByRef i_schlüssel As String)
    ' These three plain-text values are what PrüfeFreischaltungRegistry reads back at the next
    ' construction.
    SaveSetting("Aufmassmodul2", "Freischaltung", "APBenutzer", i_benutzer)
    SaveSetting("Aufmassmodul2", "Freischaltung", "Firma", i_firma)
    SaveSetting("Aufmassmodul2", "Freischaltung", "Schlüssel", i_schlüssel)
  End Sub

  Public Function LeseLizenzinhaber() As String
    Dim benutzer As String = GetSetting("Aufmassmodul2", "Freischaltung", "APBenutzer", "")
    Dim firma As String = GetSetting("Aufmassmodul2", "Freischaltung", "Firma", "")
    ' Returns user and company on separate lines.
    Return benutzer & vbNewLine & firma
  End Function

  ''' <summary>
  ''' Returns False and leaves i_datum untouched when nothing is stored. Otherwise it decrypts the
  ''' hex value into i_datum.
  ''' </summary>
  Private Function LeseAblaufdatum(ByRef i_datum As DateTime) As Boolean
    If (GetSetting(m_regProgrammName, m_regAllgemein, m_regAblaufdatum, m_stdDatumKeinSchlüssel) = m_stdDatumKeinSchlüssel) Then
      Return False
    Else
      Dim decryptedString As String = GetSetting(m_regProgrammName, m_regAllgemein, m_regAblaufdatum, m_stdDatumKeinSchlüssel)
      i_datum = Convert.ToDateTime(CryptoMemoryStream.Decrypt(HexStringToByte(decryptedString), key))
      Return True
    End If
  End Function

  Public Function GetAblaufDatum() As DateTime
    Dim ablaufdatum As DateTime
    If Not LeseAblaufdatum(ablaufdatum) Then
      ' The missing-expiry case maps to 01.01.1900, so the comparison in IstFreigeschaltet fails.
      Return Convert.ToDateTime(m_stdDatumKeinSchlüssel)
    Else
      Return ablaufdatum
    End If
  End Function

  Private Function TextStringToByteArray(ByRef str As String) As Byte()
    ' Encoding.Default uses the system's code page.
    Return Encoding.Default.GetBytes(str)
  End Function

  Private Function ByteArrayToTextString(ByRef Barr() As Byte) As String
    Return Encoding.Default.GetString(Barr)
  End Function

  Public Sub SchreibeDatumLetzterStart()
    Dim datum As DateTime
    Try
      ' Advances the stored date only when none exists or it is not in the future. A stored date
      ' later than today, for example after the clock was set back, stays in place so that
      ' IstFreigeschaltet rejects the start. A corrupt value throws, is logged, and nothing is
      ' written.
      If Not LeseLetztesStartDatum(datum) OrElse Date.Compare(datum, DateTime.Today) <= 0 Then
        SchreibeLetztesStartDatum()
      End If
    Catch ex As Exception
      Nachrichtensteuerung.GetInstance.SendeDebugNachricht("Exception in Startdatum schreiben: ", ex.Message, Nachrichtensteuerung.NachrichtenStil.Hinweis)
    End Try
  End Sub

  Private Function LeseLetztesStartDatum(ByRef i_datum As DateTime) As Boolean
    If (GetSetting(m_regProgrammName, m_regAllgemein, "LS", m_stdDatumKeinSchlüssel) = m_stdDatumKeinSchlüssel) Then
      Return False
    Else
      Dim decryptedString As String = GetSetting(m_regProgrammName, m_regAllgemein, "LS", m_stdDatumKeinSchlüssel)
      i_datum = Convert.ToDateTime(CryptoMemoryStream.Decrypt(HexStringToByte(decryptedString), key))
      Return True
    End If
  End Function

  Private Sub SchreibeLetztesStartDatum()
    Dim datum As DateTime = DateTime.Today
    Dim datumString As String = datum.ToShortDateString
    ' Stored as uppercase hex of the encrypted bytes, the form that HexStringToByte parses in
    ' LeseLetztesStartDatum and IstFreigeschaltet.
    SaveSetting(m_regProgrammName, m_regAllgemein, "LS", ByteToHexString(CryptoMemoryStream.Encrypt(datumString, key)))
  End Sub

End Class
