''' <summary>
''' Holds one update entry parsed from a semicolon-separated line, with column positions learned
''' from a header line. HeaderIndex must run on the header before any entry is constructed, because
''' the constructor reads fields only through the shared indices it sets, and every instance shares
''' them.
''' </summary>
Public Class CUpdateInfo
	Public name As String
	Public version As String
	Private intVersion As CVersion
	Private intNeededVersion As CVersion
	Public datum As Date
	Public sourceDir As String
	Public marked As Boolean = False
	Public description As String = ""
	Public neededInstallation As String

	''' <summary>
	''' Shared column positions. -1 means the current header lacks that column, and the constructor
	''' then leaves the matching field at its default.
	''' </summary>
	Private Shared idxName As Integer = -1
	Private Shared idxVersion As Integer = -1
	Private Shared idxDate As Integer = -1
	Private Shared idxNeededInstallation As Integer = -1
	Private Shared idxDescription As Integer = -1
	Private Shared idxProgram As Integer = -1

	Public program As String


	Public ReadOnly Property versionObj As CVersion
		Get
			Return intVersion
		End Get
	End Property
	Public ReadOnly Property neededVersionObj As CVersion
		Get
			Return intNeededVersion
		End Get
	End Property
	Public Sub New(ByVal line As String)
		Dim arr() As String = line.Split(";")
		' A line with fewer than five fields is skipped: every field, including both version
		' objects, stays at its default.
		If arr.Length >= 5 Then
			If idxName >= 0 Then name = arr(idxName)
			If idxVersion >= 0 Then version = arr(idxVersion)
			' CDate throws on text it cannot read as a date, and that exception leaves the
			' constructor.
			If idxDate >= 0 Then datum = CDate(arr(idxDate))
			If idxNeededInstallation >= 0 Then neededInstallation = arr(idxNeededInstallation)
			If idxDescription >= 0 Then description = arr(idxDescription)
			If idxProgram >= 0 Then program = arr(idxProgram)
			sourceDir = ""
			intVersion = New CVersion(version)
			intNeededVersion = New CVersion(neededInstallation)
		End If
	End Sub
	Shared Sub HeaderIndex(ByVal line As String)
		Dim arr() As String = line.Split(";")
		Dim ColIndex As Integer = 0
		' Resetting first means a column missing from this header goes back to -1 instead of
		' keeping a position from an earlier header.
		initHeaderIndices()
		For Each s In arr
			' Unknown column names are ignored and a repeated name keeps its last position. For
			' example, the header "Software;Name;Version" gives idxProgram 0, idxName 1 and
			' idxVersion 2.
			Select Case s
				Case "Name"
					idxName = ColIndex
				Case "Version"
					idxVersion = ColIndex
				Case "Date"
					idxDate = ColIndex
				Case "Needed Installation"
					idxNeededInstallation = ColIndex
				Case "Software"
					idxProgram = ColIndex
				Case "Comments"
					idxDescription = ColIndex
			End Select
			ColIndex += 1
		Next
	End Sub

	Private Shared Sub initHeaderIndices()
		idxName = -1
		idxVersion = -1
		idxDate = -1
		idxNeededInstallation = -1
		idxDescription = -1
		idxProgram = -1
	End Sub
End Class
