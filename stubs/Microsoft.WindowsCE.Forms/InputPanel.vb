' Stand-in for the Compact Framework's Microsoft.WindowsCE.Forms.InputPanel: the soft input panel
' of a Windows CE device, which is not to be had here. It keeps only the panel's on/off state.
Namespace Microsoft.WindowsCE.Forms
    Public Class InputPanel
        Implements System.IDisposable

        Private mEnabled As Boolean

        Public Property Enabled() As Boolean
            Get
                Return mEnabled
            End Get
            Set(ByVal value As Boolean)
                mEnabled = value
            End Set
        End Property

        Public Sub Dispose() Implements System.IDisposable.Dispose
            mEnabled = False
        End Sub
    End Class
End Namespace
