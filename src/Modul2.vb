''' <summary>
''' Wraps a native security-lock library, SglW64.dll, and builds authentication and data-signing
''' routines on top of it. SglAuthent runs a two-step exchange: it hands an authentication code and
''' random numbers to SglAuthentA, checks the reply with a local TEA encipherment keyed by part of
''' that code, and then passes the library's own random numbers, enciphered, to SglAuthentB. The
''' three signing routines share one chaining scheme: two constants seed a two-value buffer, each
''' pair of data values is XORed in and enciphered, and an odd last value is paired with a fill-up
''' constant. They differ in where each step runs: in software via SglTeaEncipher, in the lock via
''' SglCryptLock, or alternating by an interval. In verify mode they compare the final buffer with a
''' given signature instead of writing it.
''' </summary>
Module Modul2

#Region " Zugriffsschutz "

    ' ----- Function Return Codes -----
    Public Const SGL_SUCCESS As Integer = 0                         ' ok
    Public Const SGL_DGL_NOT_FOUND As Integer = 1                   ' DGL not found
    Public Const SGL_LPT_BUSY As Integer = 2                        ' LPT busy
    Public Const SGL_LPT_OPEN_ERROR As Integer = 3                  ' LPT can't be opened
    Public Const SGL_NO_LPT_PORT_FOUND As Integer = 4               ' no LPT port found
    Public Const SGL_AUTHENTICATION_REQUIRED As Integer = 5         ' authentication required
    Public Const SGL_AUTHENTICATION_FAILED As Integer = 6           ' authentication failed
    Public Const SGL_FUNCTION_NOT_SUPPORTED As Integer = 7          ' function not supported by lock
    Public Const SGL_PARAMETER_INVALID As Integer = 8               ' invalid parameters
    Public Const SGL_SIGNATURE_INVALID As Integer = 9               ' invalid signature
    Public Const SGL_USB_BUSY As Integer = 10                       ' USB interface is busy

    ' ----- SglSignData() Modes -----
    Public Const SGL_SIGNATURE_GENERATE As Integer = 0              ' generate signature
    Public Const SGL_SIGNATURE_VERIFY As Integer = 1                ' verify signature

    ' ----- Initialization Vectors for SglSignData() -----
    Public Const SGL_SIGN_DATA_INITVECTOR_1 As Integer = &HC4F8424E
    Public Const SGL_SIGN_DATA_INITVECTOR_2 As Integer = &HAB99A60C
    ''' <summary>
    ''' XORed into the second buffer value when DataLen is odd, standing in for the missing partner
    ''' of the last data value.
    ''' </summary>
    Public Const SGL_SIGN_DATA_FILLUPDATA As Integer = &HF6A67A11

    ' ----- SglReadConfig() and SglWriteConfig() Categories -----
    Public Const SGL_READ_CONFIG_LOCK_INFO As Integer = 0           ' read DGL information
    ''' <summary>
    ''' Several of these constants share values (0 and 1 each appear more than once), so a number
    ''' alone does not tell which one was meant.
    ''' </summary>
    Public Const SGL_CONFIG_LOCK_SERIES_2 As Integer = 1            ' DGL Series 2
    Public Const SGL_CONFIG_LOCK_SERIES_3 As Integer = 2            ' DGL Series 3
    Public Const SGL_CONFIG_LOCK_SERIES_4 As Integer = 3            ' DGL Series 4
    Public Const SGL_CONFIG_INTERFACE_USB As Integer = 0            ' USB interface
    Public Const SGL_CONFIG_INTERFACE_LPT As Integer = 1            ' LPT interface

#Region " Security Lock API ( SglW64.dll ) "

#Region " Declare Functions "

    ''' <summary>
    ''' Results of these bindings are compared with SGL_SUCCESS in this module. ByRef Integer
    ''' parameters receive either a single variable or the first element of a buffer, such as
    ''' SignBuffer(0).
    ''' </summary>
    Declare Function SglSearchLock Lib "SglW64.dll" Alias "SglSearchLock" (ByVal ProductId As Integer) As Integer
    Declare Function SglReadSerialNumber Lib "SglW64.dll" Alias "SglReadSerialNumber" (ByVal ProductId As Integer, ByRef SerialNumber As Integer) As Integer
    Declare Function SglReadProductId Lib "SglW64.dll" Alias "SglReadProductId" (ByRef ProductId As Integer) As Integer
    Declare Function SglWriteProductId Lib "SglW64.dll" Alias "SglWriteProductId" (ByVal OldProductId As Integer, ByVal NewProductId As Integer) As Integer
    Declare Function SglReadConfig Lib "SglW64.dll" Alias "SglReadConfig" (ByVal ProductId As Integer, ByVal Category As Integer, ByRef Data As Integer) As Integer
    Declare Function SglReadData Lib "SglW64.dll" Alias "SglReadData" (ByVal ProductId As Integer, ByVal Address As Integer, ByVal Count As Integer, ByRef Data As Integer) As Integer
    Declare Function SglWriteData Lib "SglW64.dll" Alias "SglWriteData" (ByVal ProductId As Integer, ByVal Address As Integer, ByVal Count As Integer, ByRef Data As Integer) As Integer
    Declare Function SglReadCounter Lib "SglW64.dll" Alias "SglReadCounter" (ByVal ProductId As Integer, ByVal CntNum As Integer, ByRef Data As Integer) As Integer
    Declare Function SglWriteCounter Lib "SglW64.dll" Alias "SglWriteCounter" (ByVal ProductId As Integer, ByVal CntNum As Integer, ByVal Data As Integer) As Integer
    Declare Function SglCryptLock Lib "SglW64.dll" Alias "SglCryptLock" (ByVal ProductId As Integer, ByVal KeyNum As Integer, ByVal CryptMode As Integer, ByVal BlockCnt As Integer, ByRef Data As Integer) As Integer
    Declare Function SglWriteKey Lib "SglW64.dll" Alias "SglWriteKey" (ByVal ProductId As Integer, ByVal KeyNum As Integer, ByRef Key As Integer) As Integer

#End Region

    ''' <summary>
    ''' Private, so outside this module the two steps are reached only through SglAuthent.
    ''' </summary>
    Private Declare Function SglAuthentA Lib "SglW64.dll" Alias "SglAuthentA" (ByRef AuthentCode As Integer, ByRef AppRandNum As Integer, ByRef LibRandNum As Integer) As Integer
    Private Declare Function SglAuthentB Lib "SglW64.dll" Alias "SglAuthentB" (ByRef LibRandNum As Integer) As Integer

    ''' <summary>
    ''' Führt die Authentifizierung mit dem Sicherheitsschlüssel durch
    ''' </summary>
    Function SglAuthent(ByRef AuthentCode As Integer()) As Object

        ' AuthentCode must hold at least 12 values. Elements 0 to 7 are the code passed to and
        ' returned by SglAuthentA; elements 8 to 11 are the TEA key used to check the reply.
        Dim AppRandNumArray As Integer()
        Dim AppRandEncArray As Integer()
        Dim LibRandEncArray As Integer()
        Dim AuthentCodeArray As Integer()
        Dim EncipherLibrary As Integer()
        Dim Ret As Integer
        Dim idx As Integer

        ' init arrays
        ReDim AppRandNumArray(1)
        ReDim AppRandEncArray(1)
        ReDim LibRandEncArray(1)
        ReDim AuthentCodeArray(7)
        ReDim EncipherLibrary(3)

        ' copy authent. code to local buffer
        For idx = 0 To 7
            AuthentCodeArray(idx) = AuthentCode(idx)

            ' create new authent. code
            AuthentCode(idx) = (Rnd() * 65535) Or Rnd()
        Next

        ' create new random numbers
        Randomize()
        ' (Rnd() * 65535) rounds to 0..65535 and Rnd() rounds to 0 or 1, so each value lies in
        ' 0..65535.
        AppRandNumArray(0) = (Rnd() * 65535) Or Rnd()
        AppRandNumArray(1) = (Rnd() * 65535) Or Rnd()

        ' create copy of random numbers
        AppRandEncArray(0) = AppRandNumArray(0)
        ' The library receives only these copies. The originals stay untouched so they can be
        ' enciphered locally and compared with what is in the copies after the call.
        AppRandEncArray(1) = AppRandNumArray(1)

        ' call dll function (execute first authentication)
        Ret = SglAuthentA(AuthentCodeArray(0), AppRandEncArray(0), LibRandEncArray(0))

        ' copy new (modified) authent. code back
        For idx = 0 To 7
            ' Runs whether or not the call succeeded and replaces the random values written in the
            ' first loop, so the caller ends up holding whatever SglAuthentA left in the local
            ' code buffer.
            AuthentCode(idx) = AuthentCodeArray(idx)
        Next

        ' error ?
        If (Ret <> SGL_SUCCESS) Then
            ' Any library error is reported as SGL_AUTHENTICATION_FAILED; the library's own code
            ' is dropped.
            SglAuthent = SGL_AUTHENTICATION_FAILED
            Exit Function
        End If

        ' get encipher library
        For idx = 0 To 3
            ' Elements 8 to 11 are never overwritten by the copies above, so the key is the one
            ' the caller passed in.
            EncipherLibrary(idx) = AuthentCode(idx + 8)
        Next

        ' encipher key 0 value (only one block)
        SglTeaEncipher(AppRandNumArray, AppRandNumArray, EncipherLibrary)

        ' compare unchanged to encrypted random numbers
        If (AppRandNumArray(0) <> AppRandEncArray(0) Or _
            AppRandNumArray(1) <> AppRandEncArray(1)) Then
            ' Passes only when the values SglAuthentA left in AppRandEncArray equal the local TEA
            ' encipherment of the original random numbers under that key.
            SglAuthent = SGL_AUTHENTICATION_FAILED
            Exit Function
        End If

        ' encipher random number array (only one block)
        SglTeaEncipher(LibRandEncArray, LibRandEncArray, EncipherLibrary)

        ' call dll function (execute second authentication)
        Ret = SglAuthentB(LibRandEncArray(0))
        ' SglAuthentB receives the library's random numbers enciphered with the same key; a
        ' non-success result again yields SGL_AUTHENTICATION_FAILED.
        If (Ret <> SGL_SUCCESS) Then
            SglAuthent = SGL_AUTHENTICATION_FAILED
            Exit Function
        End If

        ' The Integer result is returned boxed in Object.
        SglAuthent = SGL_SUCCESS
        Exit Function

    End Function

    ''' <summary>
    ''' Forwards every argument unchanged to SglSignDataComb, so its rules (non-zero DataLen and
    ''' LockSignInterval) apply here too.
    ''' </summary>
    Function SglSignData(ByVal ProductId As Integer, _
                         ByRef AppSignKey As Integer(), _
                         ByVal LockSignKeyNum As Integer, _
                         ByVal Mode As Integer, _
                         ByVal LockSignInterval As Integer, _
                         ByVal DataLen As Integer, _
                         ByRef Data As Integer(), _
                         ByRef Signature As Integer()) As Integer

        SglSignData = SglSignDataComb(ProductId, AppSignKey, LockSignKeyNum, Mode, LockSignInterval, DataLen, Data, Signature)

    End Function

    ''' <summary>
    ''' Ermittelt eine Signatur aus einem Datenstrom unter Verwendung des Softwareverfahrens
    ''' </summary>
    Public Function SglSignDataApp(ByRef SignKey As Integer(), ByVal Mode As Integer, ByVal DataLen As Integer, ByRef Data As Integer(), ByRef Signature As Integer()) As Integer

        Dim Ret As Integer
        ' Two-value chaining buffer; after the last block it holds the signature.
        Dim SignBuffer As Integer() = New Integer(1) {}

        ' plausibility checks
        If DataLen = 0 Then
            ' A zero length is rejected before any data is read, and Signature stays unchanged.
            SglSignDataApp = SGL_PARAMETER_INVALID
            Exit Function
        End If

        ' initialize buffer
        SignBuffer(0) = SGL_SIGN_DATA_INITVECTOR_1
        SignBuffer(1) = SGL_SIGN_DATA_INITVECTOR_2

        ' encipher data
        Dim idx As Integer
        ' Processes complete pairs only. For DataLen = 5 the bound is 3, so idx takes 0 and 2 and
        ' is 4 after the loop; for DataLen = 1 the loop is skipped and idx is 0. Each block is
        ' XORed into the previous result before enciphering, so every block depends on all earlier
        ' ones.
        For idx = 0 To (DataLen - 1) - 1 Step 2
            SignBuffer(0) = Data(idx) Xor SignBuffer(0)
            SignBuffer(1) = Data(idx + 1) Xor SignBuffer(1)
            SglTeaEncipher(SignBuffer, SignBuffer, SignKey)
        Next

        ' fillup signature
        If DataLen Mod 2 = 1 Then
            ' idx already points at the last, unpaired value, because the For loop leaves it one
            ' step past its final pass.
            SignBuffer(0) = Data(idx) Xor SignBuffer(0)
            SignBuffer(1) = SGL_SIGN_DATA_FILLUPDATA Xor SignBuffer(1)
            SglTeaEncipher(SignBuffer, SignBuffer, SignKey)
        End If

        ' The mode is checked only after the whole computation; an unknown mode returns
        ' SGL_PARAMETER_INVALID without touching Signature.
        Select Case Mode

            ' generate a new data signature
            Case SGL_SIGNATURE_GENERATE
                Signature(0) = SignBuffer(0)
                Signature(1) = SignBuffer(1)
                Ret = SGL_SUCCESS

                ' verify existing signature
            Case SGL_SIGNATURE_VERIFY
                If (Signature(0) = SignBuffer(0) And Signature(1) = SignBuffer(1)) Then
                    Ret = SGL_SUCCESS
                Else
                    Ret = SGL_SIGNATURE_INVALID
                End If

            Case Else
                Ret = SGL_PARAMETER_INVALID

        End Select

        SglSignDataApp = Ret

    End Function

    ''' <summary>
    ''' Ermittelt eine Signatur aus einem Datenstrom unter verwendung des Hardwareverfahren
    ''' </summary>
    Function SglSignDataLock(ByVal ProductId As Integer, _
                             ByVal SignKeyNum As Integer, _
                             ByVal Mode As Integer, _
                             ByVal DataLen As Integer, _
                             ByRef Data As Integer(), _
                             ByRef Signature As Integer()) As Integer

        Dim Ret As Integer
        Dim SignBuffer As Integer() = New Integer(1) {}

        ' plausibility checks
        If DataLen = 0 Then
            SglSignDataLock = SGL_PARAMETER_INVALID
            Exit Function
        End If

        ' initialize buffer
        SignBuffer(0) = SGL_SIGN_DATA_INITVECTOR_1
        SignBuffer(1) = SGL_SIGN_DATA_INITVECTOR_2

        ' encipher data
        Dim idx As Integer
        For idx = 0 To (DataLen - 1) - 1 Step 2
            SignBuffer(0) = Data(idx) Xor SignBuffer(0)
            SignBuffer(1) = Data(idx + 1) Xor SignBuffer(1)
            ' Same chaining as SglSignDataApp, but each block is handed to the lock by its first
            ' element, with mode 0 and block count 1. The lock's result replaces SignBuffer in
            ' place, and the key is chosen by number instead of being passed.
            Ret = SglCryptLock(ProductId, SignKeyNum, 0, 1, SignBuffer(0))
            If (Ret <> SGL_SUCCESS) Then
                ' A lock error ends the routine at once and is returned as is, leaving Signature
                ' unchanged.
                SglSignDataLock = Ret
                Exit Function
            End If
        Next

        ' fillup signature ?
        If DataLen Mod 2 = 1 Then
            SignBuffer(0) = Data(idx) Xor SignBuffer(0)
            SignBuffer(1) = SGL_SIGN_DATA_FILLUPDATA Xor SignBuffer(1)
            Ret = SglCryptLock(ProductId, SignKeyNum, 0, 1, SignBuffer(0))
            If (Ret <> SGL_SUCCESS) Then
                SglSignDataLock = Ret
                Exit Function
            End If
        End If

        Select Case Mode

            ' generate a new data signature
            Case SGL_SIGNATURE_GENERATE
                Signature(0) = SignBuffer(0)
                Signature(1) = SignBuffer(1)
                Ret = SGL_SUCCESS

                ' verify existing signature
            Case SGL_SIGNATURE_VERIFY
                If (Signature(0) = SignBuffer(0) And Signature(1) = SignBuffer(1)) Then
                    Ret = SGL_SUCCESS
                Else
                    Ret = SGL_SIGNATURE_INVALID
                End If

            Case Else
                Ret = SGL_PARAMETER_INVALID

        End Select

        SglSignDataLock = Ret

    End Function

    ''' <summary>
    ''' Erzeugt eine Signatur indem Das Software- und Hardwareverfahren kombiniert werden
    ''' </summary>
    Public Function SglSignDataComb(ByVal ProductId As Integer, ByRef AppSignKey As Integer(), ByVal LockSignKeyNum As Integer, ByVal Mode As Integer, ByVal LockSignInterval As Integer, ByVal DataLen As Integer, ByRef Data As Integer(), ByRef Signature As Integer()) As Integer

        Dim Ret As Integer
        Dim SignBuffer As Integer() = New Integer(1) {}

        ' plausibility checks
        If DataLen = 0 Then
            SglSignDataComb = SGL_PARAMETER_INVALID
            Exit Function
        End If
        ' A zero interval is rejected along with a zero length, before any lock call.
        If LockSignInterval = 0 Then
            SglSignDataComb = SGL_PARAMETER_INVALID
            Exit Function
        End If

        ' evaluate signature intervall
        Dim Interval As Integer = DataLen - 1
        ' 2 ^ LockSignInterval is a Double converted to Integer, so values of 31 or more overflow
        ' the conversion. Interval is the same pair bound as in the other routines.
        Dim counter As Integer = 2 ^ LockSignInterval

        ' initialize buffer
        SignBuffer(0) = SGL_SIGN_DATA_INITVECTOR_1
        SignBuffer(1) = SGL_SIGN_DATA_INITVECTOR_2

        ' encipher data
        Dim idx As Integer
        ' Blocks whose start index is a multiple of counter go to the lock; the rest use software
        ' TEA. With LockSignInterval = 2 (counter 4) and DataLen = 10, blocks 0, 4 and 8 use the
        ' lock while 2 and 6 use AppSignKey. With LockSignInterval = 1, every index is even, so
        ' every block uses the lock.
        For idx = 0 To Interval - 1 Step 2
            SignBuffer(0) = Data(idx) Xor SignBuffer(0)
            SignBuffer(1) = Data(idx + 1) Xor SignBuffer(1)

            ' encipher data with selected method
            If (idx Mod counter) = 0 Then

                ' lock is used to calculate data portion
                Ret = SglCryptLock(ProductId, LockSignKeyNum, 0, 1, SignBuffer(0))
                If Ret <> SGL_SUCCESS Then
                    SglSignDataComb = Ret
                    Exit Function
                End If
            Else
                'software used to calculate signature portion
                SglTeaEncipher(SignBuffer, SignBuffer, AppSignKey)
            End If
        Next

        ' fillup signature ?
        If DataLen Mod 2 = 1 Then
            ' The fill-up block follows the same rule using the index of the last value. For
            ' DataLen = 9 and counter 4, idx is 8, so the lock enciphers it.
            SignBuffer(0) = Data(idx) Xor SignBuffer(0)
            SignBuffer(1) = SGL_SIGN_DATA_FILLUPDATA Xor SignBuffer(1)

            ' encipher data with selected method
            If (idx Mod counter) = 0 Then

                'lock is used to calculate data portion
                Ret = SglCryptLock(ProductId, LockSignKeyNum, 0, 1, SignBuffer(0))
                If Ret <> SGL_SUCCESS Then
                    SglSignDataComb = Ret
                    Exit Function
                End If
            Else
                'software used to calculate signature portion
                SglTeaEncipher(SignBuffer, SignBuffer, AppSignKey)
            End If
        End If

        Select Case Mode

            ' generate a new data signature
            Case SGL_SIGNATURE_GENERATE
                Signature(0) = SignBuffer(0)
                Signature(1) = SignBuffer(1)
                Ret = SGL_SUCCESS

                ' verify existing signature
            Case SGL_SIGNATURE_VERIFY
                If (Signature(0) = SignBuffer(0) And Signature(1) = SignBuffer(1)) Then
                    Ret = SGL_SUCCESS
                Else
                    Ret = SGL_SIGNATURE_INVALID
                End If

            Case Else
                Ret = SGL_PARAMETER_INVALID

        End Select

        SglSignDataComb = Ret

    End Function

    ''' <summary>
    ''' Teas encipher methode 
    ''' </summary>
    Private Sub SglTeaEncipher(ByRef InData As Integer(), ByRef OutData As Integer(), ByRef TeaKey As Integer())

        ' Widened to Long and masked to 32 bits so TEA's unsigned arithmetic runs without Integer
        ' overflow; a negative Integer becomes its unsigned equivalent, e.g. -1 becomes
        ' &HFFFFFFFF.
        Dim x As Long = InData(0) And &HFFFFFFFFL
        Dim y As Long = InData(1) And &HFFFFFFFFL
        Dim k0 As Long = TeaKey(0) And &HFFFFFFFFL
        Dim k1 As Long = TeaKey(1) And &HFFFFFFFFL
        Dim k2 As Long = TeaKey(2) And &HFFFFFFFFL
        Dim k3 As Long = TeaKey(3) And &HFFFFFFFFL
        Dim sum As Long = 0
        ' The TEA key-schedule constant; sum grows by it each round.
        Dim delta As Long = &H9E3779B9L
        Dim Temp As Byte() = Nothing
        Dim Loop1 As Integer = 32

        ' 32 rounds, each updating x from y with key words 0 and 1, then y from the new x with
        ' words 2 and 3. The masks keep results within 32 bits, and (y << 4) stays below 2^36,
        ' well inside Long.
        While Loop1 > 0
            Loop1 = Loop1 - 1
            sum = (sum + delta) And &HFFFFFFFFL
            x = (x + ((((y << 4) + k0) Xor (y + sum)) Xor ((y >> 5) + k1))) And &HFFFFFFFFL
            y = (y + ((((x << 4) + k2) Xor (x + sum)) Xor ((x >> 5) + k3))) And &HFFFFFFFFL
        End While

        ' GetBytes yields the Long's eight bytes in machine order, and ToInt32 reads the first
        ' four, which on little-endian systems are the low 32 bits, as a signed Integer. All
        ' inputs were copied to locals first, so InData and OutData may be the same array, as the
        ' signing routines pass them.
        Temp = BitConverter.GetBytes(x)
        OutData(0) = BitConverter.ToInt32(Temp, 0)

        Temp = BitConverter.GetBytes(y)
        OutData(1) = BitConverter.ToInt32(Temp, 0)

    End Sub

    ''' <summary>
    ''' Teas decipher methode 
    ''' </summary>
    Private Sub SglTeaDecipher(ByRef InData As Integer(), ByRef OutData As Integer(), ByRef TeaKey As Integer())
        Dim x As Long = InData(0) And &HFFFFFFFFL
        Dim y As Long = InData(1) And &HFFFFFFFFL
        Dim k0 As Long = TeaKey(0) And &HFFFFFFFFL
        Dim k1 As Long = TeaKey(1) And &HFFFFFFFFL
        Dim k2 As Long = TeaKey(2) And &HFFFFFFFFL
        Dim k3 As Long = TeaKey(3) And &HFFFFFFFFL
        ' Starts at the value sum reaches after the 32 encipher rounds (32 times delta, kept to 32
        ' bits) and steps back by delta each round.
        Dim sum As Long = &HC6EF3720L
        Dim delta As Long = &H9E3779B9L
        Dim Temp As Byte() = Nothing
        Dim Loop1 As Integer = 32

        While Loop1 > 0
            Loop1 = Loop1 - 1
            ' Undoes the encipher rounds in reverse order: y first, then x, each subtracting the
            ' term the encipher step added.
            y = (y - ((((x << 4) + k2) Xor (x + sum)) Xor ((x >> 5) + k3))) And &HFFFFFFFFL
            x = (x - ((((y << 4) + k0) Xor (y + sum)) Xor ((y >> 5) + k1))) And &HFFFFFFFFL
            sum = (sum - delta) And &HFFFFFFFFL
        End While

        Temp = BitConverter.GetBytes(x)
        OutData(0) = CUInt(BitConverter.ToUInt32(Temp, 0))

        Temp = BitConverter.GetBytes(y)
        OutData(1) = CUInt(BitConverter.ToUInt32(Temp, 0))
    End Sub


#End Region

#End Region
End Module
