Imports System.Text.RegularExpressions

''' <summary>
''' One place as stored: its id (the key of its "fld_", "type_", "name_" entries), its folder and
''' the conditions under which its window shows. AppConfig.ImageInfoCache holds them by id, and
''' is locked while they are read or changed.
''' </summary>
Friend NotInheritable Class PlaceRecord

	''' <summary>Number of places, so of place windows that PlaceWindowBase lays out together.</summary>
	Friend Shared sz As Integer

	Friend id As String
	''' <summary>F3 the folder as an absolute path, UY as stored in "fld_" + id (absolute or relative).</summary>
	Friend F3, UY As String
	''' <summary>The template kind stored in "type_" + id.</summary>
	Friend type As Byte
	''' <summary>U3: shown only while the foreground window's title matches zr ("matches_" + id).</summary>
	Friend U3 As Boolean, zr As Regex
	''' <summary>Locations at which the place shows (2 home, 4 work, 8 on the move, 16 remote); 255 is any.</summary>
	Friend EP As Byte = 255
	''' <summary>
	''' JA: shown only within hours KS to KN ("timefrom_"/"timeto_" + id). C0J marks a range that
	''' passes midnight, stored with its ends exchanged so that KS &lt; KN.
	''' </summary>
	Friend JA As Boolean, KS, KN As Integer, C0J As Boolean
	''' <summary>The place's window while it exists.</summary>
	Friend ZC As PlaceSorter

	Friend Sub New(ByVal id As String, ByVal stored As String)
		Me.id = id : UY = stored : F3 = FileHelper.EM(stored)
	End Sub

	''' <summary>
	''' Sets the hours. 22 to 6 is kept as KS 6, KN 22 with C0J, so a test reads "outside 6 to 22".
	''' </summary>
	Friend Sub PK(ByVal startHour As Integer, ByVal endHour As Integer)
		If startHour > endHour Then
			KS = endHour : KN = startHour : C0J = True
		Else
			KS = startHour : KN = endHour : C0J = False
		End If
		JA = True
	End Sub

	''' <summary>
	''' True when the hours allow the place at the given hour of the day (0 to 23).
	''' </summary>
	Friend Function InHours(ByVal hour As Integer) As Boolean
		If Not JA Then Return True
		Dim inside As Boolean = hour >= KS AndAlso hour < KN
		Return inside <> C0J
	End Function

	''' <summary>
	''' Reads a place's stored conditions from the settings store.
	''' </summary>
	Friend Shared Function Load(ByVal db As lib_database, ByVal id As String, ByVal stored As String) As PlaceRecord
		Dim record As New PlaceRecord(id, stored)
		record.type = db.GetOrDefault(Of Byte)("type_" & id, 0)
		record.EP = db.GetOrDefault(Of Byte)("place_" & id, 255)
		Dim pattern As Regex = Nothing
		If db.TryGetValue(Of Regex)("matches_" & id, pattern) AndAlso pattern IsNot Nothing Then record.zr = pattern : record.U3 = True
		Dim startHour, endHour As Integer
		If db.TryGetValue(Of Integer)("timefrom_" & id, startHour) AndAlso db.TryGetValue(Of Integer)("timeto_" & id, endHour) Then record.PK(startHour, endHour)
		Return record
	End Function

End Class
