''' <summary>
''' A category of a news module, as the module's category table holds it.
''' </summary>
Public Class CategoryInfo
    Public Property CategoryID As Integer
    Public Property ModuleID As Integer
    Public Property ParentID As Integer
    Public Property Name As String
    Public Property SortOrder As Integer
End Class

Public Enum CategorySortType
    SortOrder
    Name
End Enum

Public Class CategoryController

    ''' <summary>
    ''' The news module's categories under parentId (Null.NullInteger: all of them), in the given order.
    ''' </summary>
    Public Function GetCategoryListAll(ByVal moduleId As Integer, ByVal parentId As Integer, ByVal sortType As CategorySortType) As List(Of CategoryInfo)
        Return DotNetNuke.Common.Utilities.CBO.FillCollection(Of CategoryInfo)(DotNetNuke.Data.DataProvider.Instance().ExecuteReader("NewsArticles_GetCategoryListAll", moduleId, parentId, CInt(sortType)))
    End Function

End Class
