Friend Module LayoutMetrics

' ----------------------------------------------------------
' Paper size
' ----------------------------------------------------------

Const BaseDpi As Integer = 96
Friend Const PanelWidth As Integer = 210

' ISO A4 210 297

Friend Const PanelHeight As Integer = 297

' ----------------------------------------------------------
' Margin
' ----------------------------------------------------------

Const MarginUnit As Single = 16
Const MarginLeft As Integer = 20
Const MarginTop As Integer = 20
Const MarginRight As Integer = 20
Const MarginBottom As Integer = 20

Friend Const PageWidthPoints As Single = 363.74304F

''' <summary>
''' 96 dpi divided by 25.4 millimetres per inch.
''' </summary>
Friend Const PixelsPerMillimeter As Double = 3.7795275590551185

''' <summary>
''' 96 pixels per inch over 72 points per inch.
''' </summary>
Friend Const PointScale As Double = 1.3333333333333333

''' <summary>
''' 210 mm times 3.7795 gives 793.7, rounded to 794.
''' </summary>
Friend Const ContentWidth As Integer = 794

''' <summary>
''' 297 mm times 3.7795 gives 1122.5, rounded to 1123.
''' </summary>
Friend Const ContentHeight As Integer = 1123

''' <summary>
''' 112/84 equals PointScale, and TitleOffset is MarginUnit 16 times 4/3.
''' </summary>
Friend Const ZoomFactor As Single = 112 / 84, TitleOffset As Single = 21.333334F

' ----------------------------------------------------------
' Box
' ----------------------------------------------------------

Friend Const TileSize As Integer = 76
Friend Const TileGap As Integer = 76
Friend Const TileHeight As Integer = 76
Friend Const TileWidth As Integer = 76

Friend Const ListHeight As Integer = 642
Friend Const ListWidth As Integer = 971
Friend Const MaxTotalHeight As Integer = 1826
Friend Const MaxHeight As Integer = 1825

' page size
' ------------------------------------------------------------------------------------

Friend Const HeaderHeight As Single = 56
''' <summary>
''' Same value as ContentHeight.
''' </summary>
Friend Const FooterOffset As Single = 1123

' rect for text
' ----------------------------------------------------------

Friend Const SidebarWidth As Single = 449.2F

Friend Const SidebarHeight As Single = 518.2477F
''' <summary>
''' Negative half of SidebarWidth, 449.2 / 2.
''' </summary>
Friend Const SidebarOffset As Single = -224.6F

Friend ScreenBounds, WorkArea As Rectangle
Friend ScreenBoundsF As RectangleF

End Module
