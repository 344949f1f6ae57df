Partial Friend Module AppConfig

Friend Const QueryModeAny As UInt32 = 0
Friend Const QueryModeKd As UInt32 = 1
Friend Const QueryModeEk As UInt32 = 2
Friend Const QueryModeM As UInt32 = 3
Friend Const QueryModeDu As UInt32 = 4
Friend Const QueryModeDi As UInt32 = 5
Friend Const QueryModeCh1 As UInt32 = 6
Friend Const QueryModeGn As UInt32 = 7
Friend Const QueryModeQz As UInt32 = 8


Friend Const FlagNone As UInt32 = 0
Friend Const FlagP As UInt32 = 1
Friend Const FlagU As UInt32 = 2
Friend Const FlagI As UInt32 = 4


''' <summary>
''' A failure is negative, so a sign test separates it from pending and success.
''' </summary>
Friend Const ResultFailure As Integer = -1
Friend Const ResultPending As Integer = 0
Friend Const ResultSuccess As Integer = 1

Friend Const ModeA As Integer = 0
Friend Const ModeB As Integer = 1
Friend Const ModeC As Integer = 2

Friend Const ShortcutKindNone As Byte = 0
Friend Const ShortcutKindE3 As Byte = 1
Friend Const ShortcutKindE5 As Byte = 2
Friend Const ShortcutKindEj As Byte = 3
Friend Const ShortcutKindC0n As Byte = 4

''' <summary>
''' FlagJc is 0, so it never tests true with And.
''' </summary>
Friend Const FlagJc As Integer = 0
Friend Const FlagL3 As Integer = 1
Friend Const FlagC0w As Integer = 1 << 2
Friend Const FlagE9 As Integer = 1 << 3
Friend Const FlagC0s As Integer = 1 << 5

Friend Const StateB As Integer = 15
Friend Const StateC As Integer = 16
Friend Const StateD As Integer = 17

Friend Const StateF As Integer = 0
Friend Const StateM As Integer = 10
Friend Const StateW As Integer = 11
Friend Const StateX As Integer = 12
Friend Const StateZ As Integer = 13
Friend Const StateAa As Integer = 14

Friend Const SearchFailed As Integer = 0
''' <summary>
''' Values count up from SearchFailed: 0, 1, 2.
''' </summary>
Friend Const SearchNone As Integer = SearchFailed + 1
Friend Const SearchSuccess As Integer = SearchNone + 1

Friend Const WindowNone As Byte = 0
Friend Const WindowMp As Byte = 1
Friend Const WindowCy0 As Byte = 2
Friend Const WindowM2 As Byte = 4
Friend Const WindowCy5 As Byte = 8
Friend Const WindowR As Byte = 16
''' <summary>
''' 1|2|4|8|16 = 31, the low five bits.
''' </summary>
Friend Const WindowAp As Byte = WindowMp Or WindowCy0 Or WindowM2 Or WindowCy5 Or WindowR
Friend Const WindowZw1 As Byte = 32
Friend Const WindowZw2 As Byte = 64
Friend Const WindowZw3 As Byte = 128
''' <summary>
''' 32|64|128 = 224, the high three bits.
''' </summary>
Friend Const WindowAw As Byte = WindowZw1 Or WindowZw2 Or WindowZw3
''' <summary>
''' 31|224 = 255, every bit of the Byte.
''' </summary>
Friend Const WindowApw As Byte = WindowAp Or WindowAw
''' <summary>
''' 1|224 = 225.
''' </summary>
Friend Const WindowAwr As Byte = WindowMp Or _
    WindowZw1 Or WindowZw2 Or WindowZw3

Friend Const SizeD As Byte = 0
''' <summary>
''' SizeCzz and SizeM share 3, and SizeD and SizeC0 share 0, so they cannot be told apart.
''' </summary>
Friend Const SizeCzz As Byte = 3
Friend Const SizeCzx As Byte = 1
Friend Const SizeEl As Byte = 2
Friend Const SizeC0 As Byte = 0
Friend Const SizeM As Byte = 3

Friend Const WidthN As Byte = 1
Friend Const WidthM As Byte = 3
Friend Const WidthMn As Byte = 2

Friend Const ColorE3 As Byte = 0
Friend Const ColorEj As Byte = 1
Friend Const ColorE5 As Byte = 2

Friend Const MatchJa As Byte = 0
Friend Const MatchCxw As Byte = 1
Friend Const MatchEp As Byte = 2

Friend Const LoadNone As Integer = 0
Friend Const LoadB As Integer = 2
Friend Const LoadA As Integer = 4
Friend Const LoadC As Integer = 32
Friend Const LoadO As Integer = 64
Friend Const LoadSr As Integer = 256
Friend Const LoadPp As Integer = 512
Friend Const LoadPq As Integer = 1024

''' <summary>
''' 32|64 = 96.
''' </summary>
Friend Const LoadCo As Integer = LoadC Or LoadO
''' <summary>
''' 256|64|32 = 352.
''' </summary>
Friend Const LoadCro As Integer = LoadSr Or LoadO Or LoadC

''' <summary>
''' 512|256|64|4|2 = 838.
''' </summary>
Friend Const LoadGc As Integer = LoadPp Or LoadSr Or LoadO Or LoadA Or LoadB
''' <summary>
''' 838|1024|32 = 1894.
''' </summary>
Friend Const LoadGq As Integer = LoadGc Or LoadPq Or LoadC

Friend Const ModeEp As Byte = 0

Friend Const LinkNone As Byte = 0
Friend Const LinkCxz As Byte = 1
Friend Const LinkCxy As Byte = 2
''' <summary>
''' 2|1 = 3.
''' </summary>
Friend Const LinkCxx As Byte = LinkCxy Or LinkCxz
Friend Const LinkM2 As Byte = 4
''' <summary>
''' 4|1 = 5.
''' </summary>
Friend Const LinkCx4 As Byte = LinkM2 Or LinkCxz
''' <summary>
''' 6 equals LinkM2 Or LinkCxy.
''' </summary>
Friend Const LinkCx3 As Byte = 6

Friend Const KindN As Byte = 0
Friend Const KindQ7 As Byte = 1
Friend Const KindAk As Byte = 2
Friend Const KindAz As Byte = 3
Friend Const KindLabel As Byte = 4
Friend Const KindType As Byte = 5
Friend Const KindCxg As Byte = 6
Friend Const KindA7 As Byte = 7
Friend Const KindCxf As Byte = 8
Friend Const KindCxe As Byte = 9
Friend Const KindCxj As Byte = 10
Friend Const KindDi As Byte = 11

End Module
