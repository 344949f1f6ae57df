Partial Friend Module AppConfig

''' <summary>
''' Same digits as BuildDate, so keep the two in step.
''' </summary>
Friend Const BuildNumber As Double = 20191013
Friend Const BuildDate As String = "20191013"

Friend Const DisplayName As String = "AldaRix"
Friend Const SlugName As String = "AldaRix"
Friend Const InternalName As String = "AldaRix"

Friend Const CodeName As String = "Dagashi"
Friend Const HashValue As String = "eadf57e7623331bba551b40c9152bf52"

Friend Const ThreadLimit As Integer = 8

Friend Const WorkerCount As Integer = 8
Friend Const RetryCount As Integer = 7

Friend Const MaxNameLength As Integer = 248

Friend Const PercentScale As Double = 100

Friend Const BufferSize As Integer = 16384
Friend Const KiloByte As Integer = 1024
Friend Const LargeBufferSize As Integer = 262144
Friend Const PageSize As Integer = 4096
''' <summary>
''' 256 times 1024.
''' </summary>
Friend Const QuarterMegabyte As Long = 262144
''' <summary>
''' 260 times 1024. MaxImageBytesLong must keep the same value.
''' </summary>
Friend Const MaxImageBytes As Integer = 266240
Friend Const MaxImageBytesLong As Long = 266240
''' <summary>
''' 128 times 1024.
''' </summary>
Friend Const HalfMegabyte As Long = 131072
Friend Const OneMegabyte As Long = 1048576
Friend Const MaxDownloadBytes As Long = QuarterMegabyte
Friend Const MaxUploadBytes As Long = QuarterMegabyte

Friend Const MaxFileNameChars As Integer = 250
Friend Const RequestTimeoutMs As Integer = 2000
Friend Const DefaultDpi As Integer = 96
Friend Const ScreenDpi As Integer = 96
Friend Const JpegQuality As Long = 85

Friend Const MaxItemsPerPage As Integer = 20
Friend Const RetryDelaySeconds As Integer = 5
Friend Const MaxRetries As Integer = 5

Friend Const ReadChunkSize As UInt64 = 4096
Friend Const MaxConcurrency As Integer = 5
Friend Const ProgressMax As UInt64 = 100

Friend Const LineSpacing As Single = 1.2F, FontScale As Single = 0.75F

Friend Const ColumnCount As Integer = 3

Friend Const LastRowIndex As Integer = 1048
Friend Const PreviousRowIndex As Integer = 1047

' -------------------------------------------------------------
' from px to pt
' -------------------------------------------------------------

Friend Const PixelToPointRatio As Single = 0.75F

''' <summary>
''' 20 times OneMegabyte.
''' </summary>
Friend Const MaxFileBytes As UInt64 = 20971520

''' <summary>
''' 1024 - 1 = 1023.
''' </summary>
Friend Const MaxSmallIndex As Integer = KiloByte - 1

''' <summary>
''' 1280 times 1024.
''' </summary>
Friend Const MediumBufferSize As Integer = 1310720
''' <summary>
''' 2^14 - 1.
''' </summary>
Friend Const MaxShortValue As Integer = 16383

Friend Const MenuItemHeight As Integer = 38
''' <summary>
''' 5 times 1048576. CacheLimit and CacheLimitAlt follow this value.
''' </summary>
Friend Const MaxCacheSize As Integer = 5242880
Friend Const CacheLimit As UInt32 = MaxCacheSize
Friend Const CacheLimitAlt As UInt32 = CacheLimit

Friend Const DefaultTimeoutSeconds As Integer = 30
Friend Const ShortDelayMs As Integer = 300
''' <summary>
''' Integer division, 300 \ 10 = 30.
''' </summary>
Friend Const PollIntervalSeconds As Integer = ShortDelayMs \ 10
Friend Const DefaultRetryCount As Integer = 10
Friend Const BatchSize As Integer = 10
Friend Const RotationAngle As Integer = 90

Friend Const MillisecondsPerSecond As UInteger = 1000
Friend Const PercentMax As UInteger = 100

Friend Const HalfPercent As UInteger = 50

Friend Const InterpolationQuality As Drawing2D.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic

''' <summary>
''' 3 minutes is 180 seconds times 1000.
''' </summary>
Friend Const ThreeMinutesMs As UInteger = 180000
Friend Const TenMinutesMs As UInteger = 600000

Friend Const TicksPerSecond As ULong = 10000000UL
''' <summary>
''' 86400 seconds times TicksPerSecond.
''' </summary>
Friend Const TicksPerDay As ULong = 864000000000UL
Friend Const TicksPerHour As ULong = 36000000000UL
Friend Const TicksPerMonth As ULong = 25920000000000UL

Friend Const MaxDecimalPlaces As Integer = 9
Friend Const TabWidth As Integer = 8
Friend Const ParagraphBreak As String = vbCrLf & vbCrLf
Friend Const BulletChar As Char = "•"c

End Module
