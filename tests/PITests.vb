Imports System.Collections.Concurrent
Imports System.Reflection
Imports System.Threading
Imports J2BasePI
Imports J2ContainedInPI
Imports NORVORA

''' <summary>
''' Each test sets the host up as a host does: oApp, the sample data file, a form holding the button,
''' a SettingsAction handler and a BindingSource of stock items as ItemBindingSource.
''' </summary>
Public Class PITests
    Implements IDisposable

    ''' <summary>
    ''' The XML that every GetSettings request is answered with; LoadPlugin sets it before the
    ''' plug-in exists.
    ''' </summary>
    Private StoredSettings As String
    ''' <summary>
    ''' Each value that the plug-in asks the host to store, in the order asked; xUnit makes a new
    ''' instance for each test, so it starts empty every time.
    ''' </summary>
    Private ReadOnly SavedSettings As New List(Of String)

    Private Function LoadPlugin(oSettings As clsPluginSettings) As PI
        ' Work posted to this thread's context then runs only when the message loop is pumped, as
        ' LookUp and the tests do with DoEvents.
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext)
        oApp = New clsApp
        StoredSettings = oSettings.SerializeToXML
        Dim oPI As New PI
        ' GetSettings requests get StoredSettings, and any other request is taken as a save and
        ' recorded.
        AddHandler oPI.SettingsAction, Sub(s, e)
                                           If e.SettingAction = PluginSettingsEventArgs.enumSettingAction.GetSettings Then
                                               e.SettingValue = StoredSettings
                                           Else
                                               SavedSettings.Add(e.SettingValue)
                                           End If
                                       End Sub
        Dim oForm As New Form
        oForm.Controls.Add(oPI)
        ' Showing the form creates the window handles of the form and the plug-in before any item
        ' data arrives.
        oForm.Show()
        ' An empty BindingSource is handed over first, as a host does, and the tests give it data
        ' later.
        oPI.ItemBindingSource = New BindingSource
        Return oPI
    End Function

    ''' <summary>Makes each item current in turn, then pumps the message loop until the look-up settles.</summary>
    Private Function LookUp(oPI As PI, ParamArray ItmCodes As String()) As List(Of clsContainedIn)
        ' Each assignment replaces the list with one item, which becomes current. With two codes,
        ' the first look-up can be overtaken by the second: FLOUR then SUGAR yields only SUGAR's
        ' R003.
        For Each ItmCode In ItmCodes
            oPI.ItemBindingSource.DataSource = IBS.Main.fGetDataConnection(False).Items.Where(Function(i) i.ItmCode = ItmCode).ToList
        Next
        ' After 20 seconds the loop gives up, so a look-up that stays in Processing can't hang the
        ' test; the results are read whatever the status.
        Dim Deadline As Date = Now.AddSeconds(20)
        Do While oPI.enuStatus = PI.enumStatus.Processing AndAlso Now < Deadline
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
        ' The results are read from a private field by name, so renaming _ContainedIn in PI breaks
        ' every look-up test. ToList copies what the collection holds at this moment.
        Return CType(GetType(PI).GetField("_ContainedIn", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(oPI), BlockingCollection(Of clsContainedIn)).ToList
    End Function

    <Fact>
    Public Sub LoadedIntoAHost_TakesTheHostsSettingsAndItsSize()
        Dim oPI As PI = LoadPlugin(New clsPluginSettings With {.SortOrder = 7, .Enabled = False})
        Assert.Equal(7, oPI.SortOrder)
        Assert.False(oPI.Enabled)
        Assert.Equal(New Size(46, 26), oPI.Size)

        ' The exact message text is asserted here, so any change to it in PI fails this test.
        Assert.Equal("Event 'SettingsAction' is not handled!", Assert.Throws(Of Exception)(Function() New PI().SortOrder).Message)
        Dim oNoValue As New PI
        ' The handler answers but leaves SettingValue as Nothing.
        AddHandler oNoValue.SettingsAction, Sub(s, e) e.SettingValue = Nothing
        Assert.Equal("Could not get Settigns for this Plugin!", Assert.Throws(Of Exception)(Function() oNoValue.Enabled).Message)
    End Sub

    <Fact>
    Public Sub EditSettings_SavesOnlyWhatTheGridConfirms()
        Dim oPI As PI = LoadPlugin(New clsPluginSettings)
        Dim Confirm As Boolean = False
        AddHandler oPI.PropertyGridSettings, Sub(s, e)
                                                 CType(s, clsPluginSettings).RemoveNonActiveItems = True
                                                 If Confirm Then e.Cancel = False
                                             End Sub
        ' The handler changes the settings but leaves e.Cancel as the plug-in raised it, so
        ' nothing may be saved.
        oPI.EditSettings()
        Assert.Empty(SavedSettings)

        Confirm = True
        oPI.EditSettings()
        ' Single also checks that the confirmed edit saved exactly once.
        Assert.True(clsPluginSettings.DeserializeFromXML(SavedSettings.Single).RemoveNonActiveItems)
    End Sub

    <Fact>
    Public Sub CurrentItemChanged_CountsWhatContainsTheItem()
        Dim oPI As PI = LoadPlugin(New clsPluginSettings)
        Assert.Equal(3, LookUp(oPI, "FLOUR").Count)
        Assert.Equal(PI.enumStatus.GotData, oPI.enuStatus)
        Assert.Empty(LookUp(oPI, "SALT"))
        Assert.Equal(PI.enumStatus.NoData, oPI.enuStatus)
        ' The look-up for FLOUR is cancelled when SUGAR becomes current before it ends.
        Assert.Equal("R003", LookUp(oPI, "FLOUR", "SUGAR").Single.ItemCode)
        ' Removing FLOUR while it is looked up leaves no current item: no data, and FLOUR's results never come.
        oPI.ItemBindingSource.DataSource = IBS.Main.fGetDataConnection(False).Items.Where(Function(i) i.ItmCode = "FLOUR").ToList
        ' Emptying the one-item list leaves no current item. The one-second pump lets any pending
        ' work of the FLOUR look-up run.
        oPI.ItemBindingSource.RemoveCurrent()
        Dim Deadline As Date = Now.AddSeconds(1)
        Do While Now < Deadline
            Application.DoEvents()
        Loop
        ' Given no codes, LookUp only waits for the status to settle and then reads the results.
        Assert.Empty(LookUp(oPI))
        Assert.Equal(PI.enumStatus.NoData, oPI.enuStatus)
        ' SUGAR becomes current after FLOUR's queries have ended, while the host answers for the settings
        ' that FLOUR's look-up reads before it adds its results: they are not added.
        Dim oLate As PI = LoadPlugin(New clsPluginSettings)
        ' This handler is added after LoadPlugin's, so each settings request is first answered and
        ' then makes SUGAR current.
        AddHandler oLate.SettingsAction, Sub(s, e) oLate.ItemBindingSource.DataSource = IBS.Main.fGetDataConnection(False).Items.Where(Function(i) i.ItmCode = "SUGAR").ToList
        Assert.Equal("R003", LookUp(oLate, "FLOUR").Single.ItemCode)

        ' With RemoveNonActiveItems set, FLOUR's three entries drop to two.
        Assert.Equal(2, LookUp(LoadPlugin(New clsPluginSettings With {.RemoveNonActiveItems = True}), "FLOUR").Count)
    End Sub

    <Fact>
    Public Sub ClickAndChoose_OpensTheScreenOfTheEntry()
        Dim oPI As PI = LoadPlugin(New clsPluginSettings)
        LookUp(oPI, "FLOUR")
        ' OnClick is protected, so it is invoked by reflection to click without mouse input; the
        ' click fills the context menu.
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(oPI, {EventArgs.Empty})
        Dim oEntries As List(Of ToolStripItem) = oPI.ContextMenuStrip.Items.Cast(Of ToolStripItem).ToList
        ' Entry texts come from clsContainedIn.ToString, as "ItemType: Description".
        Assert.Equal({"Recipe: White loaf", "Recipe: Old sponge cake", "WebCategory: Baking"}, oEntries.Select(Function(i) i.Text))
        Assert.Equal(Color.Red, oEntries(1).ForeColor)

        oEntries(0).PerformClick()
        ' The stub desktop shows the opened screen, so it can be found in Application.OpenForms.
        Assert.Equal("R001", Application.OpenForms.OfType(Of IBS.frmRecipeHeader).Single.LoadSingleItem)
        oEntries(2).PerformClick()
        Assert.Equal(Guid.Parse("3f2b8c1e-5d4a-4e6b-9c7d-1a2b3c4d5e6f"), Application.OpenForms.OfType(Of IBS.frmWebCategories).Single.AutoSelectNode)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The list is copied first because closing a form removes it from OpenForms during the
        ' loop.
        For Each oForm As Form In Application.OpenForms.Cast(Of Form).ToList
            oForm.Close()
        Next
    End Sub
End Class
