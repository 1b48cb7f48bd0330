' Shows, as a toolbar picture button, where the selected item is used: in recipes whose lines
' point at it and in web categories that list it. When the bound source's current row changes, the
' handler empties the shared result collection and cancels any earlier lookup. It then runs both
' database queries as parallel background tasks, filters the rows by the plugin settings and
' refills the collection. The status property redraws the icon, which shows the result count when
' there is data. Clicking lists each result in a context menu that opens the matching maintenance
' form; settings come from the host through the SettingsAction event, which must have a handler.
Option Explicit On
Imports IBSPI
Imports J2BasePI
Imports NORVORA
Imports NORVORA.J2Graphics
Imports NORVORA.J2Graphics.modGraphics
Imports NORVORA.J2Errors
Imports NORVORA.J2Dialogue.modDialogues
Imports NORVORA.J2Logs.modLog
Imports NORVORA.Utility
Imports J2Resources
Imports IBS_DAL
Imports IBS.Main
Imports System.ComponentModel
Imports System.Threading
Imports System.Collections.Concurrent
Public Class PI
    Inherits NORVORA.myPictureButton
    Implements J2BasePI.iJ2BasePI, IBSPI.IIBSPI, J2BasePI.iJ2BaseSettingsPI, iContainedIn
    Public Enum enumStatus
        Processing
        GotData
        NoData
        [Error]
    End Enum
    Private _enuStatus As enumStatus = enumStatus.NoData
    Public Property enuStatus As enumStatus
        Get
            Return _enuStatus
        End Get
        Set(value As enumStatus)
            ' The icon is redrawn only when the status really changes, so assigning the current
            ' status again does no drawing.
            If _enuStatus <> value Then
                _enuStatus = value
                SetIcon()
            End If
        End Set
    End Property

    Public Event SetContainedInIcon As iContainedIn.SetContainedInIconEventHandler Implements iContainedIn.SetContainedInIcon
    ''' <summary>
    ''' Declared WithEvents so the CurrentChanged handler below follows whatever source is assigned
    ''' through the property, and stops listening to the one it replaces.
    ''' </summary>
    Private WithEvents _ItemBindingSource As BindingSource
    Public Property ItemBindingSource As BindingSource Implements iContainedIn.ItemBindingSource
        Get
            Return _ItemBindingSource
        End Get
        Set(value As BindingSource)
            _ItemBindingSource = value
        End Set
    End Property
    Public Event PropertyGridSettings As CancelEventHandler Implements iJ2BaseSettingsPI.PropertyGridSettings
    Public Event SettingsAction As PluginSettingsEventHandler Implements iJ2BaseSettingsPI.SettingsAction

    Public Property enuSettingsType As App_Library.enumPluginSettingsType = Nothing Implements iJ2BaseSettingsPI.enuSettingsType
    Public Property GetSuffixName As String = "" Implements iJ2BaseSettingsPI.GetSuffixName

    ''' <summary>
    ''' Every settings read and write goes through here; with no host handler attached it throws, so
    ''' SortOrder, Enabled and the lookup handler all fail until the host subscribes.
    ''' </summary>
    Friend Sub RaiseSettingAction(ByRef e As PluginSettingsEventArgs) Implements iJ2BaseSettingsPI.RaiseSettingAction
        If SettingsActionEvent IsNot Nothing Then
            RaiseEvent SettingsAction(Me, e)
        Else
            Throw New Exception("Event 'SettingsAction' is not handled!")
        End If
    End Sub
    ''' <summary>
    ''' Reads the "General" settings from the host, lets a property grid editor change them, and
    ''' writes them back through the same event args only if the editor accepts.
    ''' </summary>
    Public Sub EditSettings() Implements iJ2BaseSettingsPI.EditSettings
        Dim oSettings As clsPluginSettings = Nothing
        Dim oE As New PluginSettingsEventArgs With {
            .SettingAction = PluginSettingsEventArgs.enumSettingAction.GetSettings,
            .Plugin = Me,
            .SettingName = "General"
        }
        RaiseSettingAction(oE)
        If oE.SettingValue IsNot Nothing Then
            oSettings = clsPluginSettings.DeserializeFromXML(oE.SettingValue)
            ' Cancel starts as True, so the edit is discarded unless a PropertyGridSettings
            ' handler clears it; with no handler nothing is saved.
            Dim CEA As New CancelEventArgs With {.Cancel = True}
            RaiseEvent PropertyGridSettings(oSettings, CEA)
            If Not CEA.Cancel Then
                ' The same args object is reused, now carrying the edited XML and the SetSettings
                ' action.
                oE.SettingValue = oSettings.SerializeToXML
                oE.SettingAction = PluginSettingsEventArgs.enumSettingAction.SetSettings
                RaiseSettingAction(oE)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads the settings from the host on first use and caches them in _Settings; once loaded,
    ''' later calls return at once without asking the host again.
    ''' </summary>
    Private Sub GetSettings()
        If _Settings IsNot Nothing Then
            Exit Sub
        End If
        Dim oE As New PluginSettingsEventArgs With {
            .SettingAction = PluginSettingsEventArgs.enumSettingAction.GetSettings,
            .Plugin = Me,
            .SettingName = "General"
        }
        RaiseSettingAction(oE)
        If oE.SettingValue IsNot Nothing Then
            _Settings = clsPluginSettings.DeserializeFromXML(oE.SettingValue)
        Else
            ' A host that answers without a value is treated as an error, so callers never see a
            ' null _Settings after this method returns.
            Throw New Exception("Could not get Settigns for this Plugin!")
        End If
    End Sub

    Private ReadOnly Property Name As String Implements IIBSPI.Name
        Get
            Return "NORVORA Contained In"
        End Get
    End Property

    Private Sub PluginInitialized() Implements iJ2BasePI.PluginInitialized

    End Sub

    ''' <summary>
    ''' Reading this loads the settings, so it throws if the host has not yet attached a
    ''' SettingsAction handler.
    ''' </summary>
    Public ReadOnly Property SortOrder As Byte Implements iJ2BasePI.SortOrder
        Get
            GetSettings()
            Return _Settings.SortOrder
        End Get
    End Property

    Public ReadOnly Property Enabled As Boolean
        Get
            GetSettings()
            Return _Settings.Enabled
        End Get
    End Property

    Public ReadOnly Property AboutAuthor As String Implements iJ2BasePI.AboutAuthor
        Get
            Return "NORVORA Limited Development Team"
        End Get
    End Property

    Public ReadOnly Property AboutCopyright As String Implements iJ2BasePI.AboutCopyright
        Get
            Return "© NORVORA Limited"
        End Get
    End Property

    Public ReadOnly Property AboutDescription As String Implements iJ2BasePI.AboutDescription
        Get
            Return "NORVORA Software Contained In"
        End Get
    End Property

    Public ReadOnly Property AboutFullName As String Implements iJ2BasePI.AboutFullName
        Get
            Return "NORVORA Software Contained In"
        End Get
    End Property

    Public ReadOnly Property AboutDate As Date Implements iJ2BasePI.AboutDate
        Get
            Return Reflection.Assembly.GetExecutingAssembly.LastWriteTime
        End Get
    End Property

    Public ReadOnly Property AboutVersion As Version Implements iJ2BasePI.AboutVersion
        Get
            Return Reflection.Assembly.GetExecutingAssembly.AssemblyVersion
        End Get
    End Property

    Public ReadOnly Property DLLFile As String Implements iJ2BasePI.DLLFile
        Get
            Return New IO.FileInfo(Reflection.Assembly.GetExecutingAssembly.Location).FullName
        End Get
    End Property

    Private _ContextMenuStrip As ContextMenuStrip = Nothing
    Public ReadOnly Property ContextMenuStrip As ContextMenuStrip
        Get
            Return _ContextMenuStrip
        End Get
    End Property

    Public ReadOnly Property ToolTipText As String Implements iJ2BasePI.ToolTipText
        Get
            Return AboutDescription
        End Get
    End Property

    Public ReadOnly Property UID As Guid Implements iJ2BasePI.UID
        Get
            ' Parses the same literal on each call, so the plugin identity is constant.
            Return Guid.Parse("c752fa6f-0a14-4274-8dec-8de8419a69e3")
        End Get
    End Property

    Public ReadOnly Property Logo As Image Implements iJ2BasePI.Logo
        Get
            Return My.Resources.Contained_In_J2_Software
        End Get
    End Property

    Friend _Settings As clsPluginSettings = Nothing

    ''' <summary>
    ''' Styling waits until the application object exists; this sets a single 20 by 20 icon, which
    ''' SetIcon later swaps for a 40 by 20 status image.
    ''' </summary>
    Private Sub PI_ParentChanged(sender As Object, e As EventArgs) Handles Me.ParentChanged
        If oApp Is Nothing Then Exit Sub
        Me.Image = My.Resources.Contained_In_Icon_20x20.GetThumbnail(New Size(20, 20)).TintImageToAppTheme
        Me.ShadowSize = New Size(1, 1)
        Me.Size = New Size(46, 26)
        Me.OnlyNonTransparentAreasAreClickable = False
    End Sub
    ''' <summary>
    ''' Built on the first SetIcon call with one image per status, then reused for every later
    ''' status change.
    ''' </summary>
    Private _StatusImages As ConcurrentDictionary(Of enumStatus, Image) = Nothing
    Private Sub SetIcon()
        If _StatusImages Is Nothing Then

            _StatusImages = New ConcurrentDictionary(Of enumStatus, Image)
            ' A 40 by 20 canvas with the icon in the left 20 by 20 half; the right half stays
            ' empty for the count badge or the processing marker.
            Dim TI As Image = New Bitmap(40, 20)
            Using G As Graphics = Graphics.FromImage(TI)
                G.DrawImage(My.Resources.Contained_In_Icon_20x20.GetThumbnail(20, 20), New Point(0, 0))
            End Using

            ' The dictionary is new here, so each AddOrUpdate acts as an add; each status gets its
            ' own clone, so tinting one leaves the others untouched.
            _StatusImages.AddOrUpdate(enumStatus.Error, BitmapFilter.Tint(TI.Clone, Color.Red, 0.3), Function(enuStatus, bmpExisting) bmpExisting)
            _StatusImages.AddOrUpdate(enumStatus.GotData, CType(TI.Clone, Image).TintImageToAppTheme, Function(enuStatus, bmpExisting) bmpExisting)
            _StatusImages.AddOrUpdate(enumStatus.NoData, BitmapFilter.Tint(TI.Clone, Color.LightGray, 0.3), Function(enuStatus, bmpExisting) bmpExisting)

            ' The processing image is tinted light blue and gets a 16 by 16 marker in the
            ' bottom-right corner with a 1 pixel margin: x = 40 - 16 - 1 = 23, y = 20 - 16 - 1 =
            ' 3.
            Dim bmp As Image = BitmapFilter.Tint(TI.Clone, Color.LightBlue, 0.3)
            Dim g1 As Graphics = Graphics.FromImage(bmp)

            Dim bmpError As Bitmap = BitmapFilter.Tint(ModuleLibrary.GetResourceImage(J2Resources.enumImages.Error_Small_16x16).GetThumbnail(New Size(16, 16), True), Color.Blue, 0.3)

            g1.DrawImage(bmpError, New Point(bmp.Width - bmpError.Width - 1, bmp.Height - bmpError.Height - 1))

            _StatusImages.AddOrUpdate(enumStatus.Processing, bmp, Function(enuStatus, bmpExisting) bmpExisting)

        End If


        ' All four statuses were added above, so this lookup finds an image for any enum value.
        Dim oImage As Image = _StatusImages(enuStatus)

        If enuStatus = enumStatus.GotData Then
            Using oG As Graphics = Graphics.FromImage(oImage)
                oG.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
                Using oSF As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center, .Trimming = StringTrimming.Word}
                    ' Covers the bottom-right quarter: on the 40 by 20 image that is x 20, y 10,
                    ' 20 wide and 10 high, where the count is drawn white on black.
                    Dim oRectangle As New RectangleF(oImage.Width / 2, oImage.Height / 2, oImage.Width / 2, oImage.Height / 2)
                    ' GetFontToFit starts from a 6 point bold font and returns a font sized so the
                    ' count text fits the 20 by 10 badge.
                    Using oStartFont As New Font("Microsoft Sans Serif", 6, FontStyle.Bold), oFont As Font = GetFontToFit(_ContainedIn.Count.ToString, oRectangle.Size, oSF, oStartFont)
                        oG.FillRectangle(Brushes.Black, oRectangle)
                        oG.DrawString(_ContainedIn.Count.ToString, oFont, Brushes.White, oRectangle, oSF)
                    End Using
                End Using
            End Using
        End If

        Me.Image = oImage

    End Sub

    ''' <summary>
    ''' Used as a concurrent set of the token sources of lookups still running; the Boolean value is
    ''' never read.
    ''' </summary>
    Private _CancellationTokenSources As New ConcurrentDictionary(Of CancellationTokenSource, Boolean)
    ''' <summary>
    ''' Written by the lookup handler and read by the click handler, so it is held in a thread-safe
    ''' collection.
    ''' </summary>
    Private _ContainedIn As New BlockingCollection(Of clsContainedIn)

    Private Sub PI_Click(sender As Object, e As EventArgs) Handles Me.Click
        ' With no results there is nothing to list, so clicks do nothing.
        If Not _ContainedIn.Any Then Exit Sub
        Try
            Dim oContextMenuStrip As New ContextMenuStrip

            For Each oContainedInItem As clsContainedIn In _ContainedIn
                ' Each entry carries its result in Tag for OpenItemMaintForm; items whose status
                ' is not Active are shown in red.
                oContextMenuStrip.Items.Add(New ToolStripMenuItem(oContainedInItem.ToString, Nothing, AddressOf OpenItemMaintForm) With {.Tag = oContainedInItem, .ForeColor = If(oContainedInItem.Status = IBS_DAL.enumItemStatus.Active, Color.Black, Color.Red)})
            Next

            ' The previous menu is disposed before being replaced, so only the latest menu is
            ' held.
            _ContextMenuStrip?.Dispose()
            _ContextMenuStrip = oContextMenuStrip
            oContextMenuStrip.Show(Control.MousePosition)
        Catch ex As myAppException
            ErrorMsg(ex.Message)
        Catch ex As Exception
            LogError(ex)
            ErrorMsg(String.Format("Application {0} captured an exception while", oApp.AppName) & Environment.NewLine & "Button Clicked")
            If DebugMode() OrElse oApp.UserInfo.IsDealer Then
                ErrorMsg(ex.Message)
                If DebugMode() Then
                    Debugger.Break()
                End If
            End If
        End Try
    End Sub


    Private Sub OpenItemMaintForm(sender As Object, e As EventArgs)
        Try
            ' The menu item's Tag holds the result attached when the menu was built in PI_Click.
            Dim oContainedIn As clsContainedIn = CType(sender, ToolStripMenuItem).Tag
            Select Case oContainedIn.ItemType
                Case clsContainedIn.enumContainedIn.Recipe
                    oApp.AppDesktop.DisplayForm(New IBS.frmRecipeHeader With {.LoadSingleItem = oContainedIn.ItemCode})
                Case clsContainedIn.enumContainedIn.WebCategory
                    ' For web categories ItemCode holds the category GUID as text (set by the web
                    ' category query), so it is parsed back here to select the node.
                    oApp.AppDesktop.DisplayForm(New IBS.frmWebCategories With {.AutoSelectNode = Guid.Parse(oContainedIn.ItemCode)})
                Case Else
                    ' Any other type throws, and the catch below logs it and shows the error
                    ' message.
                    Throw New NotImplementedException($"Contained In type {[Enum].GetName(GetType(clsContainedIn.enumContainedIn), oContainedIn.ItemType)} is not yet implemented!")
            End Select
        Catch ex As myAppException
            ErrorMsg(ex.Message)
        Catch ex As Exception
            LogError(ex)
            ErrorMsg(String.Format("Application {0} captured an exception while", oApp.AppName) & Environment.NewLine & "Trying to open a Contained In Maintenance Form!")
            If DebugMode() OrElse oApp.UserInfo.IsDealer Then
                ErrorMsg(ex.Message)
                If DebugMode() Then
                    Debugger.Break()
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' An Async Sub event handler cannot pass exceptions to its caller, so every failure is caught
    ''' inside this method.
    ''' </summary>
    Private Async Sub _ItemBindingSource_CurrentChanged(sender As Object, e As EventArgs) Handles _ItemBindingSource.CurrentChanged
        Try
            enuStatus = enumStatus.Processing

            ' The collection offers no Clear, so a snapshot is taken and each of its items is
            ' removed one by one.
            If _ContainedIn.Any Then
                Dim TmpList As List(Of clsContainedIn) = _ContainedIn.ToList
                For Each Item In TmpList
                    _ContainedIn.TryTake(Item)
                Next
            End If
            ' Cancels every lookup still running; each one stops at its next token check and
            ' removes its own source in its Finally block.
            For Each oCancellationTokenSource In _CancellationTokenSources.Keys
                ' A source can be disposed by its own handler between the key snapshot and this
                ' call; the empty catch keeps that from stopping the loop.
                Try
                    oCancellationTokenSource.Cancel()
                Catch ex As Exception

                End Try
            Next
            ' The list is cleared and earlier lookups cancelled before this check, so an empty
            ' selection leaves no stale results and shows no data.
            If ItemBindingSource Is Nothing OrElse ItemBindingSource.Current Is Nothing Then
                enuStatus = enumStatus.NoData
                Exit Sub
            End If
            ' The current row must implement IItem; any other type fails the cast and reaches the
            ' general catch.
            Dim CurrentItem As IBS_DAL.IItem = CType(ItemBindingSource.Current, IBS_DAL.IItem)
            ' The source is registered so a later selection change can cancel it, and it is
            ' removed in Finally before Using disposes it.
            Using CTS As New CancellationTokenSource()
                Try
                    _CancellationTokenSources.TryAdd(CTS, True)
                    Dim oTasks As New List(Of Task(Of List(Of clsContainedIn)))
                    oTasks.Add(GetRecipeContainedInAsync(CurrentItem, CTS.Token))
                    oTasks.Add(GetWebCategoriesContainedInAsync(CurrentItem, CTS.Token))
                    ' Both queries run at once; if either throws, the await rethrows, a
                    ' cancellation ends quietly below and any other error goes to the outer catch.
                    Await Task.WhenAll(oTasks)

                    For Each oTask In oTasks
                        GetSettings()
                        ' A newer lookup may have started since the queries ended, also while the
                        ' host answered for the settings; its results are the only ones kept.
                        CTS.Token.ThrowIfCancellationRequested()
                        Dim TrimmedList As List(Of clsContainedIn)
                        ' Web category results are always Active, so this setting only drops
                        ' recipes whose status is not Active.
                        If _Settings.RemoveNonActiveItems Then
                            TrimmedList = oTask.Result.Where(Function(f) f.Status = IBS_DAL.enumItemStatus.Active).ToList
                        Else
                            TrimmedList = oTask.Result.ToList
                        End If
                        For Each Item In TrimmedList
                            _ContainedIn.TryAdd(Item)
                        Next
                    Next
                    ' For example, two recipes and one category give a count of 3, so the status
                    ' becomes GotData and the badge shows "3".
                    If _ContainedIn.Count > 0 Then
                        enuStatus = enumStatus.GotData
                    Else
                        enuStatus = enumStatus.NoData
                    End If
                Catch ex As OperationCanceledException

                Finally
                    _CancellationTokenSources.TryRemove(CTS, Nothing)
                End Try
            End Using


        Catch ex As myAppException
            ErrorMsg(ex.Message)
        Catch ex As Exception
            LogError(ex)
            If DebugMode() OrElse oApp.UserInfo.IsDealer Then
                ErrorMsg(ex.Message)
                If DebugMode() Then
                    Debugger.Break()
                End If
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Finds recipe headers with a line whose transaction type and reference code match the item,
    ''' on a thread-pool task with its own data connection; the token is checked only before and
    ''' after the query, not while it runs.
    ''' </summary>
    Private Async Function GetRecipeContainedInAsync(oItem As IBS_DAL.IItem, oCT As CancellationToken) As Task(Of List(Of clsContainedIn))
        oCT.ThrowIfCancellationRequested()
        Dim R As Task(Of List(Of clsContainedIn)) = Task.Factory.StartNew(Function()
                                                                              Dim DB As IBS_DAL.IBSDataContext = ApplicationLibrary.fGetDataConnection(False)
                                                                              Return (From rh In DB.RecipeHeaders
                                                                                      Join rl In DB.RecipeLines On rh.RHCode Equals rl.RLCode
                                                                                      Where rl.RLTranType = oItem.ItmType AndAlso
                                                                                          rl.RLRefCode = oItem.ItmCode
                                                                                      Select New clsContainedIn With {.Status = rh.enumItmStatus, .ItemType = clsContainedIn.enumContainedIn.Recipe, .ItemCode = rh.RHCode, .Description = rh.RHDesc}).ToList()
                                                                          End Function)
        Await R
        Dim Result As New List(Of clsContainedIn)
        ' A null query result becomes an empty list, so callers always get a list they can filter.
        If R.Result IsNot Nothing Then Result.AddRange(R.Result)
        oCT.ThrowIfCancellationRequested()
        Return Result
    End Function
    ''' <summary>
    ''' Finds web categories that have an entry with the item's type and code; every result is
    ''' marked Active, and the category GUID is stored as text in ItemCode.
    ''' </summary>
    Private Async Function GetWebCategoriesContainedInAsync(oItem As IBS_DAL.IItem, oCT As CancellationToken) As Task(Of List(Of clsContainedIn))
        oCT.ThrowIfCancellationRequested()
        Dim R As Task(Of List(Of clsContainedIn)) = Task.Factory.StartNew(Function()
                                                                              Dim DB As IBS_DAL.IBSDataContext = ApplicationLibrary.fGetDataConnection(False)
                                                                              Return (From wc In DB.WebCategories
                                                                                      Join wci In DB.WebCategoryItems On wc.WCUID Equals wci.WCIWCUID
                                                                                      Where wci.WCIItemType = oItem.ItmType AndAlso
                                                                                          wci.WCIItemCode = oItem.ItmCode
                                                                                      Select New clsContainedIn With {.Status = IBS_DAL.enumItemStatus.Active, .ItemType = clsContainedIn.enumContainedIn.WebCategory, .ItemCode = wc.WCUID.ToString, .Description = wc.WCDescription}).ToList
                                                                          End Function)
        Await R
        Dim Result As New List(Of clsContainedIn)
        If R.Result IsNot Nothing Then Result.AddRange(R.Result)
        ' Checked after the query too, so a lookup cancelled while it was running returns nothing.
        oCT.ThrowIfCancellationRequested()
        Return Result
    End Function
End Class
