' Stand-in for the UCCNC program, which can't be had here: a plain main window with a status line
' that loads the plugin DLL named on its command line, hands it the host API and calls its events.
' It holds only the host API members that the plugin uses.
Imports System.Reflection
Imports System.Windows.Forms

Namespace UCCNC
    ''' <summary>
    ''' Codes of the host buttons that a plugin may ask the host to press.
    ''' </summary>
    Public Enum ButtonCode
        Reset = 1
        HomeAll = 2
    End Enum

    ''' <summary>
    ''' The host API object handed to the plugin at init.
    ''' </summary>
    Public Class HostApi
        Private ReadOnly _window As MainWindow

        Public Sub New(window As MainWindow)
            _window = window
        End Sub

        Public ReadOnly Property Serial As String
            Get
                Return "STANDIN-0001"
            End Get
        End Property

        Public Sub SetStatus(text As String)
            _window.StatusLine.Text = text
        End Sub

        ' Presses the host's own button, which the host reports back to the plugin.
        Public Sub PressButton(code As ButtonCode)
            _window.Plugin.ButtonPress(code)
        End Sub
    End Class

    Public Class MainWindow
        Inherits Form

        Public ReadOnly StatusLine As New Label()
        Public ReadOnly Plugin As Object

        Public Sub New(pluginPath As String)
            Me.Text = "UCCNC (stand-in)"
            Me.Width = 900
            Me.Height = 600
            StatusLine.Dock = DockStyle.Bottom
            StatusLine.BorderStyle = BorderStyle.Fixed3D
            Me.Controls.Add(StatusLine)
            Plugin = Assembly.LoadFrom(pluginPath).CreateInstance("Plugininterface.Entry")
            Plugin.Init(New HostApi(Me))
        End Sub

        Protected Overrides Sub OnShown(e As EventArgs)
            MyBase.OnShown(e)
            Plugin.Startup()
        End Sub

        Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
            Plugin.Shutdown()
            MyBase.OnFormClosed(e)
        End Sub
    End Class

    Module Program
        <STAThread>
        Sub Main(args As String())
            Application.Run(New MainWindow(args(0)))
        End Sub
    End Module
End Namespace
