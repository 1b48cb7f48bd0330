''' <summary>
''' One recipe or web category that contains the current stock item: a menu entry of the button.
''' </summary>
Public Class clsContainedIn
    Public Enum enumContainedIn
        Recipe
        WebCategory
    End Enum
    Public Property Status As IBS_DAL.enumItemStatus
    Public Property ItemType As enumContainedIn
    Public Property ItemCode As String
    Public Property Description As String

    Public Overrides Function ToString() As String
        Return $"{ItemType}: {Description}"
    End Function
End Class
