''' <summary>
''' Sets the language flag, then exits with code 1 unless the user check passes.
''' </summary>
Module StartUp

    Public English As Boolean

    Public Sub Main()

        English = Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName <> "ja"

        If Not UserCheckRight() Then Environment.Exit(1)

    End Sub

End Module
