' Turns command-line arguments into host startup settings. Each argument is checked against two
' tables. Debug keywords OR their flags into the global debug mode. Option prefixes either store
' the text after a colon or set a Boolean flag. Build runs every argument through both tables and
' then calls GenerateSettings.
Imports System.Environment
Imports SiMon_Classes

Public Class CmdStartupSettingsBuilder
	Inherits HostStartupSettingsBuilder


	Private ReadOnly _Parameters As String()

	Private Shared ReadOnly _DebugParameter As New Dictionary(Of String, DebugModule) From {
			{"CONSOLE", DebugModule.SHOWCONSOLE},
			{"DC", DebugModule.DC},
			{"DEBUG", DebugModule.GENERAL},
			{"DEBUGMACROS", DebugModule.SHOWMAKROS},
			{"DEBUGTA", DebugModule.IO_TA},
			{"DEBUGTAUDPREAD", DebugModule.IO_TAUDPREAD},
			{"DEBUGTAUDPWRITE", DebugModule.IO_TAUDPWRITE},
			{"DEBUGTACGIREAD", DebugModule.IO_TACGIREAD},
			{"DEBUGKNX", DebugModule.IO_KNX},
			{"DEBUGMODBUS", DebugModule.IO_MODBUS},
			{"DEBUGBECKHOFF", DebugModule.IO_BECKHOFF},
			{"DEBUGBACNET", DebugModule.IO_BACNET},
			{"DEBUGDBSTACK", DebugModule.DBSTACK},
			{"DEBUGMQTT", DebugModule.IO_MQTT},
			{"DEBUGUDP", DebugModule.UDP}
		}

	Private Shared Function Split(input As String, Optional separator As Char = ":"c) As String
		Dim parts = input.Split(separator, StringSplitOptions.RemoveEmptyEntries)
		If parts.Length < 2 Then
			Return String.Empty
		End If
		Return parts(1)
	End Function

	Private Shared Sub SetFlag(ByRef flagVariable As Object)
		flagVariable = True

	End Sub


	Public Sub New(Optional parameters As String() = Nothing)
		' GetCommandLineArgs puts the program path first, so that entry is checked against both
		' tables too.
		_Parameters = If(parameters, GetCommandLineArgs())
	End Sub

	Public Overrides Function Build() As HostStartupSettings
		Dim parameters = _Parameters
		If parameters Is Nothing Then Return New HostStartupSettings

		EvaluateAllParameter(parameters)

		Return GenerateSettings()
	End Function

	Private Sub EvaluateAllParameter(parameters As String())
		' One argument is checked against both tables, so a single argument can set a debug flag
		' and an option at once.
		For Each parameter In parameters
			EvaluateDebugParameter(parameter)
			EvaluateMiscParameter(parameter)
		Next
	End Sub

	Private Sub EvaluateDebugParameter(parameter As String)
		If String.IsNullOrWhiteSpace(parameter) Then Return
		Dim _value = DebugModule.GENERAL
		' The lookup is exact after upper-casing, so "debugknx" matches but "DEBUGKNX2" is
		' ignored. Matched flags accumulate across arguments through the OR.
		If Not _DebugParameter.TryGetValue(parameter.ToUpper, _value) Then Return

		_GlobalDebugMode = _GlobalDebugMode Or _value
	End Sub

	Private Sub EvaluateMiscParameter(parameter As String)
		If String.IsNullOrWhiteSpace(parameter) Then Return

		For Each kvp In _MiscParameter
			Dim [option] = kvp.Key
			Dim [action] = kvp.Value

			' This is a case-insensitive prefix test, so "SilentMode" also sets Silent. Every
			' matching entry runs, not only the first.
			If Not parameter.StartsWith([option], StringComparison.CurrentCultureIgnoreCase) Then Continue For

			[action].Invoke(parameter)
		Next
	End Sub

	''' <summary>
	''' Keys ending in a colon carry a value. The rest are flags set just by being present. Both
	''' spellings of the mismatch option set the same flag.
	''' </summary>
	Private ReadOnly _MiscParameter As New Dictionary(Of String, Action(Of String)) From {
		{"WEBIP:", Sub(x) _WebIP = Split(x)},
		{"WEBPORT:", Sub(x) _WebPort = Split(x)},
		{"BINDIP:", Sub(x) _BindingIPs = Split(x)},
		{"DBCLEANER:", Sub(x) _DBCleaner = Split(x)},
		{"CALLVS", Sub(x) SetFlag(_CallVS)},
		{"NOHISTORY", Sub(x) SetFlag(_NoHistory)},
		{"LOCALINI", Sub(x) SetFlag(_LocalIni)},
		{"SILENT", Sub(x) SetFlag(_Silent)},
		{"IGNOREDBMISSMATCH", Sub(x) SetFlag(_IgnoreDBMismatch)},
		{"IGNOREDBMISMATCH", Sub(x) SetFlag(_IgnoreDBMismatch)}
		}


End Class
