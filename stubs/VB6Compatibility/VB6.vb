' Stand-in for Microsoft.VisualBasic.Compatibility.VB6, which cannot be had here: only the members
' the program calls (LabelArray and the twip and Format helpers), built under the real assembly's
' name and namespace so the program's code compiles and runs unchanged.
Namespace Microsoft.VisualBasic.Compatibility.VB6

    ''' <summary>
    ''' A control array of labels, filled by SetIndex and read by index.
    ''' </summary>
    Public Class LabelArray
        Inherits System.ComponentModel.Component
        Implements System.ComponentModel.ISupportInitialize

        Private ReadOnly mLabels As New System.Collections.Generic.Dictionary(Of Short, Label)

        Public Sub New(ByVal Container As System.ComponentModel.IContainer)
            Container.Add(Me)
        End Sub

        Public Sub SetIndex(ByVal o As Label, ByVal Index As Short)
            mLabels(Index) = o
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Short) As Label
            Get
                Return mLabels(Index)
            End Get
        End Property

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
    End Class

    ''' <summary>
    ''' Twips are 1440 an inch, at the screen's vertical DPI.
    ''' </summary>
    Public Module Support

        Private Function ScreenDpiY() As Single
            Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromHwnd(IntPtr.Zero)
                Return g.DpiY
            End Using
        End Function

        Public Function TwipsToPixelsY(ByVal Y As Double) As Double
            Return Y * ScreenDpiY() / 1440
        End Function

        Public Function PixelsToTwipsY(ByVal Y As Double) As Double
            Return Y * 1440 / ScreenDpiY()
        End Function

        Public Function Format(ByVal Expression As Object, Optional ByVal Style As String = "") As String
            Return Strings.Format(Expression, Style)
        End Function
    End Module

End Namespace
