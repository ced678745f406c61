' An example program that does the host's part for the IxnoNex plug-in: it keeps the plug-in's
' settings in settings.xml, answers exchange rates from rates.txt and prints what the plug-in returns.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Windows.Forms
Imports J2.J2EventArg
Imports J2BasePI

''' <summary>
''' Runs the plug-in from the command line, with the first argument choosing one of three actions:
''' print its descriptive properties, open its settings through its own context menu, or import a
''' supplier's file and print each record set it returns. The event handlers take the host's part.
''' Settings text is read from and written to settings.xml, and exchange-rate requests are answered
''' from code/rate lines in rates.txt. Log messages go to standard error, and the settings object is
''' edited in a modal PropertyGrid form. Main returns 0 on success, 1 when any exception escapes and
''' 2 for a bad command line.
''' </summary>
Module Program
    Private Const SettingsFile As String = "settings.xml"
    Private Const RatesFile As String = "rates.txt"
    ''' <summary>
    ''' WithEvents lets the Handles clauses below subscribe to this one instance, which Main and
    ''' every handler share.
    ''' </summary>
    Private WithEvents Plugin As New PI()

    ''' <summary>
    ''' Windows Forms needs a single-threaded apartment for the dialog that OnPropertyGridSettings
    ''' shows.
    ''' </summary>
    <STAThread>
    Function Main(args As String()) As Integer
        Try
            ' No arguments becomes an empty string, which falls through to Case Else and the usage
            ' text.
            Select Case If(args.Length > 0, args(0), "")
                Case "about"
                    ' Logo is printed as its Size rather than the image. A Nothing Logo would
                    ' throw NullReferenceException, which the Catch turns into exit code 1.
                    For Each kv In New Dictionary(Of String, Object) From {
                        {"Name", Plugin.Name}, {"ToolTipText", Plugin.ToolTipText}, {"AboutAuthor", Plugin.AboutAuthor},
                        {"AboutCopyright", Plugin.AboutCopyright}, {"AboutDescription", Plugin.AboutDescription},
                        {"AboutFullName", Plugin.AboutFullName}, {"AboutDate", Plugin.AboutDate}, {"AboutVersion", Plugin.AboutVersion},
                        {"UID", Plugin.UID}, {"SortOrder", Plugin.SortOrder}, {"Enabled", Plugin.Enabled},
                        {"PreProcessorType", Plugin.PreProcessorType}, {"FileLocation", Plugin.FileLocation},
                        {"FileDialogFilter", Plugin.FileDialogFilter}, {"DLLFile", Plugin.DLLFile}, {"Logo", Plugin.Logo.Size}}
                        Console.WriteLine($"{kv.Key}: {kv.Value}")
                    Next
                Case "settings"
                    ' Clicks the plug-in's own "Settings" item, so the same code a host would
                    ' trigger runs here. Single throws when no item or more than one item has that
                    ' text.
                    Plugin.ContextMenuStrip.Items.Cast(Of ToolStripItem).Single(Function(x) x.Text = "Settings").PerformClick()
                Case "import"
                    If args.Length < 2 Then Return Usage()
                    ' With no third argument sr stays Nothing. The tests show the plug-in then
                    ' opens the path stored in its settings (UNCFilePath).
                    Dim sr As StreamReader = Nothing
                    If args.Length > 2 AndAlso args(2) = "-" Then
                        ' Standard input is copied whole into memory and rewound, so the reader
                        ' starts at the first byte of a stream that can be sought.
                        Dim ms As New MemoryStream()
                        Console.OpenStandardInput().CopyTo(ms)
                        ms.Position = 0
                        sr = New StreamReader(ms)
                    ElseIf args.Length > 2 Then
                        sr = New StreamReader(File.OpenRead(args(2)))
                    End If
                    ' args(1) is the supplier code. Only the values are printed, each XElement as
                    ' its XML text.
                    For Each recordSet In Plugin.PreProcessData(sr, Nothing, args(1)).Values
                        Console.WriteLine(recordSet)
                    Next
                Case Else
                    Return Usage()
            End Select
            Return 0
        Catch ex As Exception
            ' Only the message is written; the stack trace is dropped.
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function

    Private Function Usage() As Integer
        Console.Error.WriteLine("usage: IxnoNex.Example.exe about | settings | import SUPPLIER [FILE | -]")
        ' Exit code 2 keeps usage errors apart from failures, which return 1.
        Return 2
    End Function

    Private Sub OnSettingsAction(sender As iJ2BasePI, e As PluginSettingsEventArgs) Handles Plugin.SettingsAction
        If e.SettingAction = PluginSettingsEventArgs.enumSettingAction.GET Then
            ' With no settings file yet, the plug-in gets empty text, which
            ' clsPluginSettings.DeserializeFromXML reads as default settings.
            e.SettingValue = If(File.Exists(SettingsFile), File.ReadAllText(SettingsFile), "")
        Else
            ' Any action other than GET is treated as SET and overwrites the whole file.
            File.WriteAllText(SettingsFile, e.SettingValue)
        End If
    End Sub

    Private Sub OnGetExchangeRate(sender As Object, e As ReturnObjectEventArgs) Handles Plugin.GetExchangeRate
        ' With no rates file there are no lines, so every request ends cancelled.
        For Each line In If(File.Exists(RatesFile), File.ReadAllLines(RatesFile), {})
            ' "USD 2.5" or "usd<tab>2.5" splits into two parts. A line with one token or three
            ' tokens is ignored.
            Dim parts = line.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            ' The currency code is matched case-insensitively, and the first matching line wins.
            If parts.Length = 2 AndAlso parts(0).Equals(e.Parameter.ToString(), StringComparison.OrdinalIgnoreCase) Then
                ' The invariant culture makes "2.5" parse the same under any machine locale. A
                ' malformed rate throws FormatException back to the plug-in.
                e.ReturnObject = Decimal.Parse(parts(1), CultureInfo.InvariantCulture)
                Return
            End If
        Next
        ' Cancel reports that no rate was found; the tests show this stops the import with "Did
        ' not get Exchange Rate for '…'".
        e.Cancel = True
    End Sub

    Private Sub OnLogMessage(sender As Object, e As LogMessageEventArgs) Handles Plugin.LogMessage
        Console.Error.WriteLine($"{e.Severity}: {e.Message}")
    End Sub

    Private Sub OnPropertyGridSettings(sender As Object, e As CancelEventArgs) Handles Plugin.PropertyGridSettings
        Using form As New Form With {.Text = "IxnoNex settings", .Width = 520, .Height = 640}
            Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
            Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Bottom}
            ' The grid is added first so that it is docked last and fills whatever space the two
            ' bottom-docked buttons leave. The grid edits sender, the plug-in's settings object,
            ' in place.
            form.Controls.AddRange({New PropertyGrid With {.SelectedObject = sender, .Dock = DockStyle.Fill}, ok, cancel})
            form.AcceptButton = ok
            form.CancelButton = cancel
            ' Clearing Cancel is the only way acceptance is reported. The tests show edits are
            ' saved only then, so pressing Cancel or closing the window discards them.
            If form.ShowDialog() = DialogResult.OK Then e.Cancel = False
        End Using
    End Sub
End Module
