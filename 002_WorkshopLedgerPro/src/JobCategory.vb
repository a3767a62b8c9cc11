''' <summary>
''' tblJobCategories -- what kind of work a job is. The master list the technician classifies
''' every job under. Rename / deactivate rather than delete.
''' </summary>
Public Class JobCategory
    ''' <summary>
    ''' Holds one row of tblJobCategories. IsBuiltIn blocks rename and deactivation in
    ''' JobCategoryService, and CreatedAt and UpdatedAt hold UTC round-trip strings.
    ''' </summary>
    Public Property JobCategoryId As Long
    Public Property Name As String
    Public Property IsBuiltIn As Boolean
    Public Property IsActive As Boolean
    Public Property CreatedAt As String
    Public Property UpdatedAt As String
End Class
