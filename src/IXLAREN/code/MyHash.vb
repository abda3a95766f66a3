Namespace IXLAREN.code
''' <summary>
''' A Hashtable that callers fill with Update: a new key is added, an existing key gets the new value.
''' </summary>
Public Class MyHash
    Inherits Hashtable

    Public Sub Update(ByVal key As Object, ByVal value As Object)
        Me.Item(key) = value
    End Sub

End Class
End Namespace
