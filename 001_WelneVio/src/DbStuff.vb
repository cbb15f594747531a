''' <summary>
''' Checks whether the row's table has a column named n, reading that column's value; returns False
''' when no column matches or any error occurs.
''' </summary>
Module DbStuff
    Public Function FieldExists(ByRef rs As DataRow, ByVal n As String) As Boolean
        'Abfrage ob es das Feld gibt
        On Error GoTo fehler
        For Each spalte As DataColumn In rs.Table.Columns
            If spalte.ColumnName = n Then
                rs(spalte).ToString()
                FieldExists = True
                Exit Function
            End If
        Next
fehler:
        FieldExists = False
    End Function
End Module
