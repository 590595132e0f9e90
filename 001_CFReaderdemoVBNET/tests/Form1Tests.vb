Imports CFReader_demo_VBNET
Imports Xunit

' The stand-in of CFReader.dll holds one port and one reader: no two tests at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Drives Form1 as a user does: its buttons and menu item are clicked and txtLog is read.
Public Class Form1Tests
    Implements IDisposable

    Private ReadOnly form As New Form1()

    Public Sub New()
        form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
    End Sub

    Private Function Log() As String
        Return form.Controls("txtLog").Text
    End Function

    Private Sub Click(button As String)
        CType(form.Controls(button), Button).PerformClick()
    End Sub

    Private Sub Connect(port As String, Optional binary As Boolean = False, Optional auto As Boolean = False)
        form.Controls("txtComport").Text = port
        CType(form.Controls(If(binary, "RadioButton1", "RadioButton2")), RadioButton).Checked = True
        CType(form.Controls("CheckBox1"), CheckBox).Checked = auto
        Click("Button1")
    End Sub

    <Fact>
    Public Sub ConnectInBinaryWithAutoShowsTheReadersOwnSettings()
        form.Controls("txtBaudrate").Text = "38400"
        Connect("SIMULATION:04A1B2C3", binary:=True, auto:=True)
        ' The library's ASCIIZ-style strings end in zeros, where the text box ends each line.
        Assert.Equal("CFReader.dll Version=CFReader.dll stand-in 1.0Connected.." & vbCrLf &
                     "SIMULATION NO-1BaudRate=9600Protocol=1" & vbCrLf &
                     "Station ID=0" & vbCrLf, Log())
    End Sub

    <Fact>
    Public Sub APortWithNoReaderDoesNotConnect()
        Connect("Com1")
        Assert.EndsWith("stand-in 1.0Unable to connect..", Log())
    End Sub

    <Fact>
    Public Sub ReadAppendsTheCardsUid()
        Connect("SIMULATION:04A1B2C3")
        Click("Button2")
        Assert.EndsWith("Station ID=0" & vbCrLf & vbCrLf & "04A1B2C3", Log())
    End Sub

    <Fact>
    Public Sub ReadWithNoCardAppendsNothing()
        Connect("SIMULATION", binary:=True)
        Click("Button2")
        Assert.EndsWith("Station ID=0" & vbCrLf & vbCrLf, Log())
    End Sub

    <Fact>
    Public Sub DisconnectClosesTheReader()
        Connect("SIMULATION:04A1B2C3")
        Click("Button3")
        Assert.Equal(vbCrLf & "Reader disconnected" & vbCrLf, Log())
        Click("Button2")
        Assert.Equal(vbCrLf & "Reader disconnected" & vbCrLf & vbCrLf, Log())
    End Sub

    <Fact>
    Public Sub FileExitClosesTheWindow()
        form.Menu.MenuItems(0).MenuItems(0).PerformClick()
        Assert.True(form.IsDisposed)
    End Sub
End Class

' Starts the program as it starts itself, and closes its window once the window is up.
Public Class MainTests
    <Fact>
    Public Sub MainOpensTheDemoWindow()
        Dim title As String = Nothing
        Dim closeWhenShown As EventHandler =
            Sub()
                RemoveHandler Application.Idle, closeWhenShown
                title = Application.OpenForms(0).Text
                Application.OpenForms(0).Close()
            End Sub
        AddHandler Application.Idle, closeWhenShown
        Form1.Main()
        Assert.Equal("CFreader VB Demo", title)
    End Sub
End Class
