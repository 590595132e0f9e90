' Drives a reader from a small Windows form through one shared HID_Reader. Button1 reports the DLL
' version, opens the port with the typed baud rate and protocol choice, and logs the reader type
' and configuration. Button2 sends "select" and appends the reply, and Button3 closes the reader
' and port. Button2 and Button3 assume Button1 has connected.
Imports System

Imports QuaroFen.MultiIso.CFReader
Imports QuaroFen.MultiIso.CFReader.HID_Reader

Public Class Form1

    ''' <summary>
    ''' Created with the form, so the connection Button1 opens is the one the other handlers use.
    ''' </summary>
    Dim reader As New HID_Reader()

    Sub New()
        MyBase.New()
        '
        ' Required for Windows Form Designer support
        '
        InitializeComponent()

    End Sub 'New

    ' The main entry point for the application.
#Region " Windows Form Designer generated code "

    Public Shared Sub Main()
        Application.Run(My.Forms.Form1)
    End Sub 'Main

#End Region


    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        reader.RDR_CloseReader()
        reader.RDR_CloseComm()
        ' Assigned rather than appended, so the log is cleared down to this message.
        txtLog.Text = vbCrLf + "Reader disconnected" + vbCrLf
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        reader.RDR_AbortContinuousReadExt()
        ' Continuous reading is stopped and the buffer emptied first, so the reply read into
        ' respStr comes after this command.
        reader.RDR_EmptyCommRcvBuffer()
        Dim respStr As String = ""
        reader.RDR_SendCommandGetData("select", "", respStr)
        txtLog.Text += vbCrLf + respStr
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        Dim presetSettings As New HID_Reader.presetSettings()
        Dim readerConfig As New HID_Reader.readerConfig()

        Dim resp As String = ""
        reader.RDR_GetDLLVersionStr(resp)
        txtLog.Text = "CFReader.dll Version=" + resp + vbCrLf

        ' The text must be a base-10 number within Int32 range, or this throws before any port is
        ' opened.
        presetSettings.baudRate = Convert.ToInt32(txtBaudrate.Text, 10)
        ' A checked RadioButton1 gives 1, unchecked gives 0, and the autobaud checkbox below
        ' becomes a byte the same way.
        presetSettings.protocol = Convert.ToInt16(RadioButton1.Checked)

        'comport,autobaudDetect,btDevice,presetSettings
        If Not reader.RDR_OpenSingle(txtComport.Text, Convert.ToByte(CheckBox1.Checked), 0S, presetSettings) = 0 Then
            ' A nonzero return from RDR_OpenSingle is taken as a successful connection.
            reader.RDR_AbortContinuousReadExt()
            reader.RDR_EmptyCommRcvBuffer()
            txtLog.Text += "Connected.." + vbCrLf
            reader.RDR_GetReaderType(resp)
            txtLog.Text += resp + vbCrLf
            readerConfig = reader.RDR_GetReaderConfig()
            txtLog.Text += "BaudRate=" + readerConfig.baudRate.ToString() + "Protocol=" + readerConfig.protocol.ToString() + vbCrLf
            txtLog.Text += "Station ID=" + readerConfig.stationID.ToString() + vbCrLf
        Else
            txtLog.Text += "Unable to connect.."
        End If
    End Sub

    Private Sub MenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem2.Click
        Me.Close()
    End Sub

End Class
