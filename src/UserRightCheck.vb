Imports Circle_UserMath
Imports Microsoft.Win32

''' <summary>
''' Decides whether the program may run on this machine, showing a message and returning False at
''' the first failed step. UserCheckRight drives the sequence: a random challenge answered by
''' RightUser, a program-name check, a match of two user codes against the local network adapters,
''' and then two encrypted registry markers read by CheckRegS1 and CheckRegS2. When neither marker
''' exists yet, MakeRegS2 and MakeRegS1 write both, and they are read again before the final test.
''' The Request and Reply tables and StrValue are module state shared by these calls.
''' </summary>
Module UserRightCheck

    ''' <summary>
    ''' Request(i) and Reply(i) form a pair for i from 1 to 10; index 0 is never filled, which
    ''' matches the 1-based range from RollDice.
    ''' </summary>
    Dim Request(10) As String
    Dim Reply(10) As String
    ''' <summary>
    ''' Replaced on every UserCheckRight call and public, so the same RightUser instance is
    ''' reachable outside the module after the check.
    ''' </summary>
    Public RUser As RightUser
    ''' <summary>
    ''' Holds the raw registry string last read by CheckRegS1 or CheckRegS2; each of them overwrites
    ''' it.
    ''' </summary>
    Dim StrValue As String
    Dim UserName As String
    Dim MachineName As String

    Public Function UserCheckRight() As Boolean

        Dim EngRS1, EngRS2, EngSS1, EngSS2 As Boolean

        Request(1) = "ABCDEFG"
        Request(2) = "EGEKREL"
        Request(3) = "KFWEMFDIOPGUOPO"
        Request(4) = "468539ERE0372"
        Request(5) = "KGMFL4URJGMV"
        Request(6) = "JRTLTPFUIDEHRKF"
        Request(7) = "FLDDOERRJFBV"
        Request(8) = "SFDFKFGERUEIEO"
        Request(9) = "POUYTEEHJKBXC"
        Request(10) = "ZCCVBNKLHDSERTUY"

        Reply(1) = "183746FJFHE84"
        Reply(2) = "KJHGFDNVCU"
        Reply(3) = "RRTBT5678934"
        Reply(4) = "GHJMNFRRERE"
        Reply(5) = "HFERPTKV83KFG"
        Reply(6) = "MXBEELEUT9"
        Reply(7) = "383JKMTGF0EP"
        Reply(8) = "DFKJRTI40TRIG"
        Reply(9) = "RLJKWRFGOFD"
        Reply(10) = "49RTIFLBKSGTE335"

        RUser = New RightUser

        Try
            Dim ReqAsk As Integer

            ' One pair is chosen at random, so the expected reply varies between runs; a wrong
            ' answer from RUser.Ask fails the whole check.
            ReqAsk = RollDice(10)

            If Reply(ReqAsk) <> RUser.Ask(Request(ReqAsk)) Then
                If English Then
                    MsgBox("Circle_UserMath.dll is broken.")
                Else
                    MsgBox("正常なCircle_UserMath.dllファイルがありません。")
                End If
                Return False
            End If
            If RUser.PrName("プログラム名") <> "円加工" Then
                If English Then
                    MsgBox("Circle_UserMath.dll is for defferent program.")
                Else
                    MsgBox("円加工用のCircle_UserMath.dllファイルではありません。")
                End If
                Return False
            End If

            UserName = RUser.CustomerName()
            MachineName = RUser.MachineName()

            Dim UCode1 As String = "UserCode1"
            Dim UCode2 As String = "UserCode2"

            ' The two codes, as they stand after this call, are matched against this machine's
            ' network adapters.
            RUser.User("あなたは誰", UCode1, UCode2)

            If Not GetUsrCode(UCode1, UCode2) Then
                If English Then
                    MsgBox("This License is not for this Computer.")
                Else
                    MsgBox("このパソコンのライセンスではありません。")
                End If
                Return False
            End If

            Call CheckRegS1(EngRS1, EngSS1)
            Call CheckRegS2(EngRS2, EngSS2)

            ' Markers are written only when both are missing: S2 is created before S1, and both
            ' are re-read so the test below sees the new state. If just one marker is missing,
            ' nothing is written, and the missing one still passes because its R is False.
            If Not EngRS1 And Not EngRS2 Then
                If Not MakeRegS2() Then
                    If English Then
                        MsgBox("Can't write in Registory S2.")
                    Else
                        MsgBox("レジストリＳ２に書き込めません。")
                    End If
                    Return False
                End If
                If Not MakeRegS1() Then
                    If English Then
                        MsgBox("Can't write in Registory S1.")
                    Else
                        MsgBox("レジストリＳ１に書き込めません。")
                    End If

                    Return False
                End If
                Call CheckRegS1(EngRS1, EngSS1)
                Call CheckRegS2(EngRS2, EngSS2)
            End If

            ' And binds tighter than Or, so the check fails when either marker exists but does not
            ' decrypt to the expected text, for example R1=True with S1=False.
            If EngRS1 And Not EngSS1 Or EngRS2 And Not EngSS2 Then
                If English Then
                    MsgBox("License is moved out of This Computer.")
                Else
                    MsgBox("このパソコンからライセンスが外されました。")
                End If
                Return False
            End If

            Return True

        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns a value from 1 to NumSides taken from one random byte. For example, byte 237 with
    ''' NumSides 10 gives 237 Mod 10 = 7, plus 1 = 8. NumSides must be nonzero, or Mod throws.
    ''' </summary>
    Public Function RollDice(ByVal NumSides As Integer) As Integer

        Dim RandomNumber As Integer
        Dim RandGen As Security.Cryptography.RNGCryptoServiceProvider
        Dim Bytes() As Byte = {0}

        RandGen = New System.Security.Cryptography.RNGCryptoServiceProvider
        RandGen.GetBytes(Bytes)
        RandomNumber = (Convert.ToInt32(Bytes(0)) Mod NumSides) + 1
        Return (RandomNumber)

    End Function

    ''' <summary>
    ''' Returns True as soon as any adapter's type name equals Ucode1 and its physical address text
    ''' equals Ucode2. It returns False if no adapter matches or there are no adapters.
    ''' </summary>
    Public Function GetUsrCode(ByVal Ucode1 As String, ByVal Ucode2 As String)

        Dim GlobalProps = System.Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties()

        For Each Adapter As System.Net.NetworkInformation.NetworkInterface In _
            System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()

            Dim AdapterProps As System.Net.NetworkInformation.IPInterfaceProperties = Adapter.GetIPProperties()

            If Ucode1 = Adapter.NetworkInterfaceType.ToString() Then

                ' PhysicalAddress.ToString gives hex digits with no separators, so Ucode2 must be
                ' in that form to match.
                If Ucode2 = Adapter.GetPhysicalAddress().ToString Then
                    Return True
                End If

            End If

        Next

        Return False

    End Function

    ''' <summary>
    ''' R reports whether the key and value exist, and S reports whether the value decrypts to the
    ''' marker text. R starts True and is cleared at each missing step, and S is still False at
    ''' every such exit, so R=False always comes with S=False.
    ''' </summary>
    Public Sub CheckRegS1(ByRef R As Boolean, ByRef S As Boolean)

        Dim key As RegistryKey
        Dim regvalue As Object

        Dim StrConstKey As String = "KeyPlaceholder@Example"
        Dim Enc As Simple3Des = New Simple3Des(StrConstKey)

        R = True
        S = False

        key = GetKey(2)
        key = OpenSKey(key, "Software\Mnte")

        If key Is Nothing Then
            R = False
            Exit Sub
        End If

        regvalue = GetRegistry(key, "Encle")

        If regvalue Is Nothing Then
            R = False
            Exit Sub
        Else
            StrValue = CStr(regvalue)
        End If

        ' A value that exists but decrypts to anything else leaves R=True and S=False, which
        ' UserCheckRight treats as a license moved off this computer.
        If Enc.DecryptData(StrValue) = "CircleYes" Then
            S = True
            Exit Sub
        End If

        S = False

    End Sub

    ''' <summary>
    ''' Mirrors CheckRegS1 against a different root, key and value name, with the same meaning for R
    ''' and S.
    ''' </summary>
    Public Sub CheckRegS2(ByRef R As Boolean, ByRef S As Boolean)

        Dim key As RegistryKey
        Dim regvalue As Object

        Dim StrConstKey As String = "KeyPlaceholder@Example"
        Dim Enc As Simple3Des = New Simple3Des(StrConstKey)

        R = True
        S = False

        key = GetKey(3)
        key = OpenSKey(key, "SOFTWARE\BvupOD")

        If key Is Nothing Then
            R = False
            Exit Sub
        End If

        regvalue = GetRegistry(key, "Djsdmf")

        If regvalue Is Nothing Then
            R = False
            Exit Sub
        Else
            StrValue = CStr(regvalue)
        End If

        If Enc.DecryptData(StrValue) = "CircleYes" Then
            S = True
            Exit Sub
        End If

        S = False

    End Sub

    ''' <summary>
    ''' Creates the key path one level at a time and stores the encrypted marker that CheckRegS1
    ''' looks for; it returns False if any step fails.
    ''' </summary>
    Private Function MakeRegS1() As Boolean
        Dim key As RegistryKey

        Dim StrConstKey As String = "KeyPlaceholder@Example"
        Dim Enc As Simple3Des = New Simple3Des(StrConstKey)

        key = GetKey(2)
        key = CreateSKey(key, "Software")

        If key Is Nothing Then
            Return False
        End If

        key = CreateSKey(key, "Mnte")

        If key Is Nothing Then
            Return False
        End If

        Dim StrWrite As String = Enc.EncryptData("CircleYes")

        If SetRegistry(key, "Encle", StrWrite) Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Counterpart of MakeRegS1 for the location that CheckRegS2 reads. It uses the same key
    ''' string, so CheckRegS2 can decrypt what is written here.
    ''' </summary>
    Private Function MakeRegS2() As Boolean
        Dim key As RegistryKey

        Dim StrConstKey As String = "KeyPlaceholder@Example"
        Dim Enc As Simple3Des = New Simple3Des(StrConstKey)

        key = GetKey(3)
        key = CreateSKey(key, "SOFTWARE")

        If key Is Nothing Then
            Return False
        End If

        key = CreateSKey(key, "BvupOD")

        If key Is Nothing Then
            Return False
        End If

        Dim StrWrite As String = Enc.EncryptData("CircleYes")

        If SetRegistry(key, "Djsdmf", StrWrite) Then
            Return True
        End If

        Return False

    End Function

End Module
