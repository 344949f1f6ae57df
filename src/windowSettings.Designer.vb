Partial Class windowSettings
    Inherits ScaledForm

    Friend WithEvents InfoTooltip As ToolTip
    Friend WithEvents MenuButton As Controls.PictogramButton
    Friend WithEvents AddButton As Controls.PictogramButton
    Friend WithEvents PropertiesButton As Controls.PictogramButton
    Friend WithEvents Separator As Controls.LineSeparator
    Friend WithEvents ItemList As Controls.CategorizedListview
    Friend WithEvents Background As Controls.SurfacePanel
    Friend Shadows WithEvents HelpButton As Controls.PictogramButton
    Friend WithEvents FilterButton As Controls.PictogramButton

    Public Sub New()
        _iconQueue = New ParallelStack(Of Integer, String, String)
        ' The loader thread calls back when a batch of icons is in; the rows are drawn again then.
        _iconsLoadedCallback = New MethodInvoker(AddressOf ItemList_Redraw)
        ' AeroStateChanged: the window style follows the composition state again.
        _refreshCallback = New MethodInvoker(AddressOf PositionWindow)
        InitializeComponent()
        InitializeMenus()
        FinalizeLayout(330, 430)
    End Sub

    Private Sub ItemList_Redraw()
        ItemList.D7()
    End Sub

    Private Sub InitializeComponent()
        InfoTooltip = New ToolTip : MenuButton = New Controls.PictogramButton : AddButton = New Controls.PictogramButton
        PropertiesButton = New Controls.PictogramButton : Separator = New Controls.LineSeparator : ItemList = New Controls.CategorizedListview
        Background = New Controls.SurfacePanel : HelpButton = New Controls.PictogramButton : FilterButton = New Controls.PictogramButton
        Background.SuspendLayout() : SuspendLayout()
        ' The list fills the window above a one-pixel separator and the button bar.
        ItemList.Location = ScalePoint(0, 0) : ItemList.Size = ScaleSize(330, 389) : ItemList.TabIndex = 0
        ItemList.AddCategory("Places") : ItemList.AddCategory("Rules")
        Separator.Location = ScalePoint(0, 389) : Separator.Size = ScaleSize(330, 1) : Separator.TabStop = False
        Dim buttonSize As Size = ScaleSize(32, 32)
        ' Add opens the add menu; Properties (places) and Filter (rules) share one spot and are shown
        ' by the selection; Help and the options menu sit at the far end. The pictograms are the
        ' glyphs of TrayIconFactory.RenderScaledKindBitmap: 0 cross, 6 screen, 5 funnel, 7 question
        ' mark, 1 ellipsis.
        AddButton.Location = ScalePoint(5, 4) : AddButton.Size = buttonSize : AddButton.PictogramIndex = 0 : AddButton.TabIndex = 1
        PropertiesButton.Location = ScalePoint(42, 4) : PropertiesButton.Size = buttonSize : PropertiesButton.PictogramIndex = 6
        PropertiesButton.TabIndex = 2 : PropertiesButton.Visible = False
        FilterButton.Location = ScalePoint(42, 4) : FilterButton.Size = buttonSize : FilterButton.PictogramIndex = 5
        FilterButton.TabIndex = 3 : FilterButton.Visible = False
        HelpButton.Location = ScalePoint(256, 4) : HelpButton.Size = buttonSize : HelpButton.PictogramIndex = 7 : HelpButton.TabIndex = 4
        MenuButton.Location = ScalePoint(293, 4) : MenuButton.Size = buttonSize : MenuButton.PictogramIndex = 1 : MenuButton.TabIndex = 5
        InfoTooltip.SetToolTip(AddButton, Localizer.Translate("Add"))
        InfoTooltip.SetToolTip(PropertiesButton, Localizer.Translate("Display Properties"))
        InfoTooltip.SetToolTip(FilterButton, Localizer.Translate("Edit rule"))
        InfoTooltip.SetToolTip(HelpButton, Localizer.Translate("Help"))
        InfoTooltip.SetToolTip(MenuButton, Localizer.Translate("Options"))
        With Background.Controls
            .Add(AddButton) : .Add(PropertiesButton) : .Add(FilterButton) : .Add(HelpButton) : .Add(MenuButton)
        End With
        Background.Location = ScalePoint(0, 390) : Background.Size = ScaleSize(330, 40) : Background.TabIndex = 1
        With Me.Controls
            .Add(ItemList) : .Add(Separator) : .Add(Background)
        End With
        Text = "AldaRix" : Icon = TrayIconFactory.GearIcon
        FormBorderStyle = FormBorderStyle.FixedToolWindow : ShowInTaskbar = False
        MaximizeBox = False : MinimizeBox = False : ControlBox = False
        BackColor = SystemColors.Window : StartPosition = FormStartPosition.Manual
        Background.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' The add menu (nothing selected, and the Add button), the place and rule menus (right click on
    ''' a row) and the options menu (the menu button). A MenuItem belongs to one menu only.
    ''' </summary>
    Private Sub InitializeMenus()
        AddPlaceMenuItem = New MenuItem(Localizer.Translate("Add &place..."))
        AddRuleMenuItem = New MenuItem(Localizer.Translate("Add &rule..."))
        PlacePropertiesMenuItem = New MenuItem(Localizer.Translate("Display &properties..."))
        RemovePlaceMenuItem = New MenuItem(Localizer.Translate("&Remove place"))
        EditRuleMenuItem = New MenuItem(Localizer.Translate("&Edit rule..."))
        RemoveRuleMenuItem = New MenuItem(Localizer.Translate("&Remove rule"))
        UpdatesMenuItem = New MenuItem(Localizer.Translate("&Update options..."))
        PackThemeMenuItem = New MenuItem(Localizer.Translate("Pack &theme..."))
        RelativePathsMenuItem = New MenuItem(Localizer.Translate("Use re&lative paths"))
        RelativePathsMenuItem.Checked = AppConfig.IsLoaded
        PortabilityMenuItem = New MenuItem(Localizer.Translate("Create &portable copy..."))
        ClearCacheMenuItem = New MenuItem(Localizer.Translate("&Clear cache..."))
        AdvancedSettingsMenuItem = New MenuItem(Localizer.Translate("&Advanced settings..."))
        WindowOptionMenuItem = New MenuItem(Localizer.Translate("Run &automatically at startup"))
        _separatorItem = New MenuItem("-") : _separatorItem1 = New MenuItem("-") : _separatorItem2 = New MenuItem("-") : _separatorItem3 = New MenuItem("-")
        _separatorItem4 = New MenuItem("-") : _separatorItem5 = New MenuItem("-") : _separatorItem6 = New MenuItem("-") : _separatorItem7 = New MenuItem("-")
        _addMenu = New Controls.ContextMenu
        _addMenu.MenuItems.AddRange(New MenuItem() {AddPlaceMenuItem, AddRuleMenuItem})
        _placeMenu = New Controls.ContextMenu
        _placeMenu.MenuItems.AddRange(New MenuItem() {PlacePropertiesMenuItem, _separatorItem, RemovePlaceMenuItem})
        _ruleMenu = New Controls.ContextMenu
        _ruleMenu.MenuItems.AddRange(New MenuItem() {EditRuleMenuItem, _separatorItem1, RemoveRuleMenuItem})
        _optionsMenu = New Controls.ContextMenu
        _optionsMenu.MenuItems.AddRange(New MenuItem() {UpdatesMenuItem, _separatorItem2, PackThemeMenuItem, _separatorItem3, RelativePathsMenuItem, _separatorItem4,
            PortabilityMenuItem, _separatorItem5, ClearCacheMenuItem, _separatorItem6, AdvancedSettingsMenuItem, _separatorItem7, WindowOptionMenuItem})
    End Sub
End Class
