' Stand-in for the Microsoft.Web.WebView2 browser control, which can't run under Mono (see the README).
' It holds only the members that the program calls. No page runs: NavigateToString raises
' NavigationCompleted, and ExecuteScriptAsync writes the script it got to standard output and completes.
' Each line of standard input is taken as one message the page posts (its JSON), raised as WebMessageReceived.
Imports System.Threading

Namespace Microsoft.Web.WebView2.Core

    Public Class CoreWebView2Environment
        Public ReadOnly Property UserDataFolder As String

        Private Sub New(userDataFolder As String)
            Me.UserDataFolder = userDataFolder
        End Sub

        Public Shared Function CreateAsync(browserExecutableFolder As String, userDataFolder As String, options As Object) As Task(Of CoreWebView2Environment)
            Return Task.FromResult(New CoreWebView2Environment(userDataFolder))
        End Function
    End Class

    Public Class CoreWebView2Settings
        Public Property IsGeneralAutofillEnabled As Boolean = True
    End Class

    Public Class CoreWebView2NavigationCompletedEventArgs
        Inherits EventArgs
        Public ReadOnly Property IsSuccess As Boolean = True
    End Class

    Public Class CoreWebView2WebMessageReceivedEventArgs
        Inherits EventArgs
        Private ReadOnly _json As String

        ''' <summary>The page's message as JSON, as the page would have posted it.</summary>
        Public Sub New(webMessageAsJson As String)
            _json = webMessageAsJson
        End Sub

        Public ReadOnly Property WebMessageAsJson As String
            Get
                Return _json
            End Get
        End Property

        ''' <summary>The posted string itself; fails when the page posted something other than a string.</summary>
        Public Function TryGetWebMessageAsString() As String
            Dim token = Newtonsoft.Json.Linq.JToken.Parse(_json)
            If token.Type <> Newtonsoft.Json.Linq.JTokenType.String Then Throw New ArgumentException("The message is not a string.")
            Return token.ToString()
        End Function
    End Class

    Public Class CoreWebView2
        Public ReadOnly Property Settings As New CoreWebView2Settings()
        Public Event NavigationCompleted As EventHandler(Of CoreWebView2NavigationCompletedEventArgs)
        Public Event WebMessageReceived As EventHandler(Of CoreWebView2WebMessageReceivedEventArgs)
        Private Shared _last As CoreWebView2
        Private Shared _reader As Thread
        Private _ctx As SynchronizationContext

        ''' <summary>Completes the navigation later on the caller's thread, as the real control does.</summary>
        Public Sub NavigateToString(htmlContent As String)
            _ctx = If(SynchronizationContext.Current, New SynchronizationContext())
            _ctx.Post(Sub(state) RaiseEvent NavigationCompleted(Me, New CoreWebView2NavigationCompletedEventArgs()), Nothing)
            _last = Me
            If _reader Is Nothing Then
                _reader = New Thread(AddressOf ReadMessages) With {.IsBackground = True}
                _reader.Start()
            End If
        End Sub

        ''' <summary>Hands each non-blank line of standard input to the control that navigated last, on its thread.</summary>
        Private Shared Sub ReadMessages()
            Using input As New IO.StreamReader(Console.OpenStandardInput())
                Dim line = input.ReadLine()
                While line IsNot Nothing
                    Dim view = _last, json = line.Trim()
                    If json <> "" Then view._ctx.Post(Sub(state) view.Receive(json), Nothing)
                    line = input.ReadLine()
                End While
            End Using
        End Sub

        Private Sub Receive(json As String)
            RaiseEvent WebMessageReceived(Me, New CoreWebView2WebMessageReceivedEventArgs(json))
        End Sub

        Public Function ExecuteScriptAsync(javaScript As String) As Task(Of String)
            Console.WriteLine("[webview] " & javaScript)
            Return Task.FromResult("null")
        End Function
    End Class

End Namespace

Namespace Microsoft.Web.WebView2.WinForms

    Public Class WebView2
        Inherits System.Windows.Forms.Control

        Public Property DefaultBackgroundColor As System.Drawing.Color
        Public ReadOnly Property CoreWebView2 As Core.CoreWebView2

        Public Function EnsureCoreWebView2Async(Optional environment As Core.CoreWebView2Environment = Nothing) As Task
            If _CoreWebView2 Is Nothing Then _CoreWebView2 = New Core.CoreWebView2()
            Return Task.CompletedTask
        End Function
    End Class

End Namespace
