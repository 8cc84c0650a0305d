' Stand-in for the maker's shared library Syvoza, which can't be had here: a small working replacement
' with only what MarcoPoloExport calls. Build joins the elements with the separator, each one in double
' quotes when QuotedData is set; Nothing gives an empty element.
Namespace slTools

    Public Class cStringSeparator

        Private ReadOnly separator As String
        Private ReadOnly elements As New List(Of String)

        Public Property QuotedData As Boolean

        Public Sub New(separator As String)
            Me.separator = separator
        End Sub

        Public Sub Clean()
            elements.Clear()
        End Sub

        Public Sub AddElement(value As Object)
            elements.Add(Convert.ToString(value))
        End Sub

        Public Function Build() As String
            Return String.Join(separator, elements.Select(Function(e) If(QuotedData, """" & e & """", e)))
        End Function

    End Class

End Namespace
