''' <summary>
''' Plain data holder for one task's descriptive fields and run times; it has no logic, so callers
''' must fill and check every value.
''' </summary>
Public Class TaskInfo
    Public Property TaskName As String
    Public Property StatoTask As String
    Public Property NextRunTime As DateTime
    Public Property TaskUser As String
    Public Property AzioniEseguibili As String
    Public Property StatoAttivo As Byte
    Public Property LastRunTime As DateTime
    Public Property Categoria As String
End Class
