' Stand-in for WebView2 (Microsoft.Web.WebView2), the Edge renderer that exists only on Windows.
' It renders no page: the control shows the address it was sent to, and raises the events that
' LivePanel handles when its code calls them. Only the members the program uses are here.
Imports System.Drawing
Imports System.Windows.Forms

Namespace Microsoft.Web.WebView2.Core

    Public Class CoreWebView2EnvironmentOptions
        Public Sub New(Optional additionalBrowserArguments As String = Nothing)
            Me.AdditionalBrowserArguments = additionalBrowserArguments
        End Sub
        Public Property AdditionalBrowserArguments As String
    End Class

    Public Class CoreWebView2Environment
        Public ReadOnly Property UserDataFolder As String
        Public ReadOnly Property Options As CoreWebView2EnvironmentOptions

        Private Sub New(folder As String, options As CoreWebView2EnvironmentOptions)
            UserDataFolder = folder
            Me.Options = options
        End Sub

        Public Shared Function CreateAsync(browserExecutableFolder As String, userDataFolder As String, options As CoreWebView2EnvironmentOptions) As Task(Of CoreWebView2Environment)
            Return Task.FromResult(New CoreWebView2Environment(userDataFolder, options))
        End Function
    End Class

    Public Class CoreWebView2Settings
        Public Property AreDefaultContextMenusEnabled As Boolean = True
        Public Property AreDevToolsEnabled As Boolean = True
        Public Property IsStatusBarEnabled As Boolean = True
        Public Property IsZoomControlEnabled As Boolean = True
    End Class

    Public Class CoreWebView2NewWindowRequestedEventArgs
        Inherits EventArgs
        Public Sub New(uri As String)
            Me.Uri = uri
        End Sub
        Public ReadOnly Property Uri As String
        Public Property Handled As Boolean
    End Class

    Public Enum CoreWebView2ProcessFailedKind
        BrowserProcessExited
        RenderProcessExited
        RenderProcessUnresponsive
    End Enum

    Public Class CoreWebView2ProcessFailedEventArgs
        Inherits EventArgs
        Public Sub New(kind As CoreWebView2ProcessFailedKind)
            ProcessFailedKind = kind
        End Sub
        Public ReadOnly Property ProcessFailedKind As CoreWebView2ProcessFailedKind
    End Class

    Public Class WebView2RuntimeNotFoundException
        Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>The browser core of one view: where it was sent, whether it is muted, and its events.</summary>
    Public Class CoreWebView2
        Friend Sub New(owner As Control)
            _owner = owner
        End Sub

        Private ReadOnly _owner As Control
        Public ReadOnly Property Settings As New CoreWebView2Settings()
        Public Property IsMuted As Boolean
        Public ReadOnly Property Source As String = "about:blank"

        Public Event NewWindowRequested As EventHandler(Of CoreWebView2NewWindowRequestedEventArgs)
        Public Event ProcessFailed As EventHandler(Of CoreWebView2ProcessFailedEventArgs)

        Public Sub Navigate(uri As String)
            _Source = uri
            _owner.Invalidate()
        End Sub

        ''' <summary>What the page would do when it opens a window of its own.</summary>
        Public Sub RequestNewWindow(uri As String)
            RaiseEvent NewWindowRequested(Me, New CoreWebView2NewWindowRequestedEventArgs(uri))
        End Sub

        ''' <summary>What the runtime does when its process fails.</summary>
        Public Sub FailProcess(kind As CoreWebView2ProcessFailedKind)
            RaiseEvent ProcessFailed(Me, New CoreWebView2ProcessFailedEventArgs(kind))
        End Sub
    End Class

End Namespace

Namespace Microsoft.Web.WebView2.WinForms

    ''' <summary>The view: paints the address it shows, muted or not, where the video would be.</summary>
    Public Class WebView2
        Inherits Control

        Public Property DefaultBackgroundColor As Color
            Get
                Return BackColor
            End Get
            Set(value As Color)
                BackColor = value
            End Set
        End Property

        Public ReadOnly Property CoreWebView2 As Core.CoreWebView2

        Public Function EnsureCoreWebView2Async(Optional environment As Core.CoreWebView2Environment = Nothing) As Task
            If _CoreWebView2 Is Nothing Then _CoreWebView2 = New Core.CoreWebView2(Me)
            Return Task.CompletedTask
        End Function

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            If _CoreWebView2 Is Nothing Then Return
            Dim text = $"{_CoreWebView2.Source}{Environment.NewLine}{If(_CoreWebView2.IsMuted, "(音なし)", "(音あり)")}"
            TextRenderer.DrawText(e.Graphics, text, Font, ClientRectangle, Color.Gainsboro,
                                  TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak Or TextFormatFlags.NoPrefix)
        End Sub
    End Class

End Namespace
