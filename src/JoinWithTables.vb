' Extends a database relation with the metadata tables at each end, exchanging FromTable and
' ToTable whenever SwapTables runs.
Imports MetadataProviders

Public Class JoinWithTables
    Inherits DataBaseRelation

    Public FromTable As rdMetadataTable
    Public ToTable As rdMetadataTable

    Public Sub New()
    End Sub

    Public Overrides Sub SwapTables()
        MyBase.SwapTables()
        Dim tblTemp As rdMetadataTable = FromTable
        FromTable = ToTable
        ToTable = tblTemp
    End Sub
End Class
