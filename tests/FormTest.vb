Imports System.Threading

''' <summary>
''' Base of the tests: the program's own default forms, a card made in a temporary folder and
''' reached at the root "/t/", and the files the program keeps beside itself
''' (Application.StartupPath) removed again afterwards.
''' </summary>
Public MustInherit Class FormTest
    Implements IDisposable

    Protected ReadOnly Startup As String = Application.StartupPath
    Protected Const CardRoot As String = "/t/"
    Protected Card As String

    Protected ReadOnly Property Main As DScovery.Form1
        Get
            Return DScovery.My.MyProject.Forms.Form1
        End Get
    End Property

    Protected Sub MakeCard()
        Card = Path.Combine(Path.GetTempPath(), "dscovery-card-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(Card, "d_system"))
        Diagnostics.Process.Start("ln", "-sfn " & Card & " /t").WaitForExit()
        Environment.SetEnvironmentVariable("DSCOVERY_CARDS", CardRoot)
    End Sub

    ''' <summary>Writes a ROM whose header holds the 12-byte title and the 4-byte code.</summary>
    Protected Sub WriteNds(ByVal relative As String, ByVal title As Byte(), ByVal code As Byte())
        Dim file As String = Path.Combine(Card, relative)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Dim header(511) As Byte
        Array.Copy(title, header, title.Length)
        Array.Copy(code, 0, header, 12, 4)
        IO.File.WriteAllBytes(file, header)
    End Sub

    Protected Function Ascii(ByVal text As String) As Byte()
        Return System.Text.Encoding.ASCII.GetBytes(text)
    End Function

    ''' <summary>Shows the main window and selects the card, which lists its games.</summary>
    Protected Sub OpenCard()
        Main.Show()
        Main.ListBox2.SelectedIndex = 0
    End Sub

    Protected Function Row(ByVal code As String) As ListViewItem
        Return Main.ListView1.Items.Cast(Of ListViewItem)().Single(Function(i) i.SubItems(2).Text = code)
    End Function

    ''' <summary>
    ''' Runs open, which shows a modal dialog, and answer once the dialog's message loop runs
    ''' (a tick while the dialog is still being shown waits for the next one).
    ''' </summary>
    Protected Sub AnswerDialog(ByVal open As Action, ByVal answer As Action)
        Dim timer As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   If Not Application.MessageLoop Then Return
                                   timer.Dispose()
                                   answer()
                               End Sub
        timer.Start()
        open()
    End Sub

    ''' <summary>Raises a control's protected event method, as a user's click would.</summary>
    Protected Sub Raise(ByVal target As Object, ByVal method As String, ByVal e As EventArgs)
        target.GetType().GetMethod(method, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance,
                                   Nothing, {e.GetType()}, Nothing).Invoke(target, {e})
    End Sub

    ''' <summary>
    ''' Starts the program as its Main does, through My.Application, on a thread of its own, runs
    ''' whileRunning once the main window's message loop runs, and waits for the program to end.
    ''' </summary>
    Protected Sub RunProgram(ByVal whileRunning As Action)
        Dim failure As Exception = Nothing
        Dim program As New Thread(Sub()
                                      Try
                                          AnswerDialog(Sub() DScovery.My.MyProject.Application.Run(New String() {}), whileRunning)
                                      Catch ex As Exception
                                          failure = ex
                                      End Try
                                  End Sub)
        program.SetApartmentState(ApartmentState.STA)
        program.Start()
        Assert.True(program.Join(30000), "the program did not end")
        If failure IsNot Nothing Then Throw New Exception(failure.Message, failure)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each form As Form In Application.OpenForms.Cast(Of Form)().ToList()
            form.Dispose()
        Next
        DScovery.My.MyProject.Forms.Form1 = Nothing
        DScovery.My.MyProject.Forms.Dialog1 = Nothing
        DScovery.My.MyProject.Forms.Download = Nothing
        DScovery.My.MyProject.Forms.updating = Nothing
        DScovery.My.MyProject.Forms.About = Nothing
        For Each folder As String In {"data", "covers"}
            If Directory.Exists(Path.Combine(Startup, folder)) Then Directory.Delete(Path.Combine(Startup, folder), True)
        Next
        For Each file As String In {"Languages.INI", "ADVANsCEne_NDScrc.xml", "ADVANsCEne_NDScrc.zip"}
            IO.File.Delete(Path.Combine(Startup, file))
        Next
        If Card IsNot Nothing Then
            IO.File.Delete("/t")
            Directory.Delete(Card, True)
        End If
        Environment.SetEnvironmentVariable("DSCOVERY_CARDS", Nothing)
    End Sub
End Class
