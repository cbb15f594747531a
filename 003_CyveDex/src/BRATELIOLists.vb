''' <summary>
''' Tests whether a VB Collection holds a key by indexing it and treating any exception as absent.
''' The string variant also returns False when the item cannot be converted to String.
''' </summary>
Public Module BRATELIOLists

#Region "BRATELIOCollection"

  Public Function CollectionStringExists(ByRef c As Collection, s As String)
    Try
      Dim n As String = c(s)
      Return True
    Catch
    End Try
    Return False
  End Function


  Public Function CollectionObjectExists(c As Collection, name As String) As Boolean
    Try
      Dim o As Object = c(name)
      Return True
    Catch
    End Try
    Return False
  End Function

#End Region

End Module
