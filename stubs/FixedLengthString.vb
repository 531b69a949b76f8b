' Stand-in for FixedLengthString of the VB6 compatibility library (not to be had here):
' a string that always holds the length it was made with.

Namespace Microsoft.VisualBasic.Compatibility.VB6

    Public Class FixedLengthString

        Private ReadOnly length As Integer
        Private text As String

        Public Sub New(ByVal length As Integer)
            Me.length = length
            Value = ""
        End Sub

        ' A shorter value is padded with spaces, a longer one cut.
        Public Property Value() As String
            Get
                Return text
            End Get
            Set(ByVal newValue As String)
                text = Left(newValue & Space(length), length)
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return text
        End Function

    End Class

End Namespace
