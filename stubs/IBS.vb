' Stand-in for the host business application's data layer, application library and maintenance
' screens, which can't be had here. Its database is one XML data file, read afresh into each new
' IBSDataContext.
Imports System.Xml.Serialization

Namespace IBS_DAL
    Public Enum enumItemStatus
        Active
        Inactive
    End Enum

    Public Interface IItem
        Property ItmType As String
        Property ItmCode As String
    End Interface

    ''' <summary>A stock item.</summary>
    Public Class Item
        Implements IItem
        <XmlAttribute> Public Property ItmType As String Implements IItem.ItmType
        <XmlAttribute> Public Property ItmCode As String Implements IItem.ItmCode
    End Class

    Public Class RecipeHeader
        <XmlAttribute> Public Property RHCode As String
        <XmlAttribute> Public Property RHDesc As String
        <XmlAttribute> Public Property enumItmStatus As enumItemStatus
    End Class

    ''' <summary>A line of a recipe: RLCode is its recipe's RHCode, RLTranType and RLRefCode the item it uses.</summary>
    Public Class RecipeLine
        <XmlAttribute> Public Property RLCode As String
        <XmlAttribute> Public Property RLTranType As String
        <XmlAttribute> Public Property RLRefCode As String
    End Class

    Public Class WebCategory
        <XmlAttribute> Public Property WCUID As Guid
        <XmlAttribute> Public Property WCDescription As String
    End Class

    Public Class WebCategoryItem
        <XmlAttribute> Public Property WCIWCUID As Guid
        <XmlAttribute> Public Property WCIItemType As String
        <XmlAttribute> Public Property WCIItemCode As String
    End Class

    <XmlRoot("IBSData")>
    Public Class IBSDataContext
        Public Property Items As New List(Of Item)
        Public Property RecipeHeaders As New List(Of RecipeHeader)
        Public Property RecipeLines As New List(Of RecipeLine)
        Public Property WebCategories As New List(Of WebCategory)
        Public Property WebCategoryItems As New List(Of WebCategoryItem)
    End Class
End Namespace

Namespace IBS.Main
    Public Module ApplicationLibrary
        ''' <summary>The data file that each new data context is read from.</summary>
        Public DataFile As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "IBSData.xml")

        Public Function fGetDataConnection(ObjectTracking As Boolean) As IBS_DAL.IBSDataContext
            Using oStream As IO.Stream = IO.File.OpenRead(DataFile)
                Return CType(New XmlSerializer(GetType(IBS_DAL.IBSDataContext)).Deserialize(oStream), IBS_DAL.IBSDataContext)
            End Using
        End Function
    End Module
End Namespace

Namespace IBS
    ''' <summary>The host's recipe screen, opened for one recipe.</summary>
    Public Class frmRecipeHeader
        Inherits Form
        Public Property LoadSingleItem As String

        Protected Overrides Sub OnLoad(e As EventArgs)
            Text = "Recipe " & LoadSingleItem
            MyBase.OnLoad(e)
        End Sub
    End Class

    ''' <summary>The host's web category screen, opened with one category selected.</summary>
    Public Class frmWebCategories
        Inherits Form
        Public Property AutoSelectNode As Guid

        Protected Overrides Sub OnLoad(e As EventArgs)
            Text = "Web category " & Main.fGetDataConnection(False).WebCategories.FirstOrDefault(Function(c) c.WCUID = AutoSelectNode)?.WCDescription
            MyBase.OnLoad(e)
        End Sub
    End Class
End Namespace
