''' <summary>
''' Exercises the user check at start-up with its dialog closed by a timer, the registry marks
''' through missing, written and mismatched states, the adapter-code match, and the dice range.
''' </summary>
Public Class UserRightCheckTests

    <Fact>
    Public Sub StartRefusesWithTheStandIn()

        Dim Shown As Integer
        ' Each 200 ms tick closes and counts every open form, so a modal message box cannot block
        ' the test, and exactly one form must have appeared.
        Dim Closer As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler Closer.Tick, Sub()
                                    For Each Box As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToArray()
                                        Shown += 1
                                        Box.Close()
                                    Next
                                End Sub
        Closer.Start()
        Dim Result As Boolean = UserCheckRight()
        Closer.Stop()

        Assert.False(Result)
        Assert.Equal(1, Shown)

    End Sub

    <Fact>
    Public Sub MarksAreMissingWrittenAndWrong()

        Dim R, S As Boolean
        Try
            CheckRegS1(R, S) : Assert.False(R)
            CheckRegS2(R, S) : Assert.False(R)

            ' The mark writers are private shared methods, so they are reached by reflection, and
            ' each must report success.
            Assert.True(GetType(UserRightCheck).GetMethod("MakeRegS1", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing))
            Assert.True(GetType(UserRightCheck).GetMethod("MakeRegS2", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing))
            CheckRegS1(R, S) : Assert.True(R And S)
            CheckRegS2(R, S) : Assert.True(R And S)

            ' Writing a value encrypted from different text leaves the marks present but wrong, so
            ' R stays true while S turns false.
            Dim Other As String = New Simple3Des("KeyPlaceholder@Example").EncryptData("CircleNo")
            SetRegistry(CreateSKey(GetKey(2), "Software\Mnte"), "Encle", Other)
            SetRegistry(CreateSKey(GetKey(3), "SOFTWARE\BvupOD"), "Djsdmf", Other)
            CheckRegS1(R, S) : Assert.True(R And Not S)
            CheckRegS2(R, S) : Assert.True(R And Not S)
        Finally
            ' Both trees are deleted even when an assertion fails, and False stops an exception
            ' when a key was never created.
            GetKey(2).DeleteSubKeyTree("Software\Mnte", False)
            GetKey(3).DeleteSubKeyTree("SOFTWARE\BvupOD", False)
        End Try

    End Sub

    <Fact>
    Public Sub UsrCodeMatchesOnlyAnAdapterOfThisMachine()

        Dim Adapter = Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces().First()
        Dim AdapterType As String = Adapter.NetworkInterfaceType.ToString()

        Assert.True(GetUsrCode(AdapterType, Adapter.GetPhysicalAddress().ToString()))
        Assert.False(GetUsrCode(AdapterType, "NoSuchAddress"))

    End Sub

    <Fact>
    Public Sub DiceRollsStayInRange()

        For i As Integer = 1 To 1000
            Assert.InRange(RollDice(10), 1, 10)
        Next

    End Sub

End Class
