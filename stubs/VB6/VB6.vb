' Stand-in for Microsoft.VisualBasic.Compatibility.VB6, the VB6 compatibility library, which is
' not to be had here. It holds only what the simulator's form calls.
Namespace Microsoft.VisualBasic.Compatibility.VB6

    ' A VB6 control array of labels: each label is kept under the index that the designer gives it.
    Public Class LabelArray
        Inherits Component
        Implements ISupportInitialize

        Private ReadOnly mLabels As New Collections.Generic.Dictionary(Of Short, Label)

        Public Sub New(ByVal Container As IContainer)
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

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Module Formatting
        Public Function Format(ByVal Expression As Object, Optional ByVal Style As String = "") As String
            Return Strings.Format(Expression, Style)
        End Function
    End Module

End Namespace
