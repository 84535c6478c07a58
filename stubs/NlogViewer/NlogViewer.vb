' Stand-in for the NlogViewer control: a list of the NLog events that reach the "NlogViewer"
' target, shown in every open viewer.
Imports System.Collections.ObjectModel
Imports NLog
Imports NLog.Targets

Namespace NlogViewer

    Public Class NlogViewer
        Inherits GroupBox

        Friend Shared ReadOnly Viewers As New List(Of WeakReference(Of NlogViewer))
        Private ReadOnly Lines As New ObservableCollection(Of String)

        Public Sub New()
            Content = New ListBox With {.ItemsSource = Lines}
            SyncLock Viewers
                Viewers.Add(New WeakReference(Of NlogViewer)(Me))
            End SyncLock
        End Sub

        Public Property Title As String
            Get
                Return CStr(Header)
            End Get
            Set(value As String)
                Header = value
            End Set
        End Property

        Friend Sub Append(line As String)
            Dispatcher.BeginInvoke(Sub() Lines.Add(line))
        End Sub
    End Class

    ''' <summary>The NLog target that feeds the viewers; NLog.config names it as type "NlogViewer".</summary>
    <Target("NlogViewer")>
    Public Class NlogViewerTarget
        Inherits TargetWithLayout

        Protected Overrides Sub Write(logEvent As LogEventInfo)
            Dim line = RenderLogEvent(Layout, logEvent)
            SyncLock NlogViewer.Viewers
                NlogViewer.Viewers.RemoveAll(Function(w) Not w.TryGetTarget(Nothing))
                For Each w In NlogViewer.Viewers
                    Dim v As NlogViewer = Nothing
                    If w.TryGetTarget(v) Then v.Append(line)
                Next
            End SyncLock
        End Sub
    End Class
End Namespace
