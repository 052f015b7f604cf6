''' <summary>
''' Looks up a carrier and service by returning the first shipviacode entry, in array order, that
''' begins with the given code.
''' </summary>
Public Class SHIPVIA
    Public shipviacode() As String
    Public Function getCarrierAndService(via As String) As String
        Try
            For x As Integer = 0 To shipviacode.Length - 1
                If (shipviacode(x).StartsWith(via)) Then
                    Return shipviacode(x)
                End If
            Next
        Catch ex As Exception

        End Try
        ' Reached when nothing matches or an exception occurs, such as an unset array or a Nothing
        ' entry.
        Return ""
    End Function
End Class
