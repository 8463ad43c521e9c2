' Expands placeholder markup in XAML text: version-conditional comment blocks, search/replace
' pairs, designer bindings and values, the user tag, SDK and SimonDK data-point references, and
' schema includes. ReplaceAll or ReplaceAllLazy runs these steps in a fixed order on one string,
' and each step's output feeds the next. The last step, ReplaceIncludes, calls ReplaceAll again
' for every included schema or data point, so nested content goes through the whole pipeline.
' Schemas come from XamlSchemaProvider, which mirrors the cache's schema collection in a
' dictionary, and data points come from the IDatakonfigProvider. CurrentVersion and the error list
' are instance state shared by all calls, so SetCurrentVersion must come before the ReplaceAll it
' should affect.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Text.RegularExpressions

''' <summary>
''' Base class implementing IXamlReplacer
''' Has special methods to replace xaml code accordingly
''' </summary>
Partial Public MustInherit Class XamlReplacer
	Implements IXamlReplacer

	''' <summary>
	''' Baseline for version comparisons; RestoreCurrentVersion sets CurrentVersion back to this
	''' value.
	''' </summary>
	Protected ReadOnly _AssemblyVersion As Version = modAssembly.GetAssemblyVersion()
	Protected ReadOnly _Cache As clsCacheBase
	''' <summary>
	''' Collects messages for schema names that could not be resolved; GetErrorMessages hands out
	''' this same list, so entries stay until ClearErrorMessages.
	''' </summary>
	Protected ReadOnly _ErrorMessages As New List(Of String)
	Protected ReadOnly _UserTag As String = ""
	''' <summary>
	''' When True, each regex step logs its elapsed milliseconds.
	''' </summary>
	Protected ReadOnly _DebuggerVersion As Boolean
	''' <summary>
	''' Version that ReplaceVersionTags compares against inside ReplaceAll and ReplaceAllLazy. It
	''' starts at the assembly version and changes only through SetCurrentVersion and
	''' RestoreCurrentVersion.
	''' </summary>
	Protected Property CurrentVersion As Version

	''' <summary>
	''' Missing providers and settings are replaced by defaults built on the same cache, with no
	''' schema provider function, so a replacer can be made from a cache and a user tag alone.
	''' </summary>
	Public Sub New(cache As clsCacheBase, userTag As String, Optional datakonfigProvider As IDatakonfigProvider = Nothing, Optional schemaProvider As XamlSchemaProvider = Nothing, Optional showDebugInformation As Boolean = False, Optional settings As XamlReplacerSettings = Nothing)
		_Cache = cache
		_UserTag = userTag
		_DebuggerVersion = showDebugInformation
		Me.DatakonfigProvider = If(datakonfigProvider, New DatakonfigProvider(cache, Nothing))
		Me.SchemaProvider = If(schemaProvider, New XamlSchemaProvider(cache, Nothing))
		Me.Settings = If(settings, New XamlReplacerSettings())
		Me.CurrentVersion = _AssemblyVersion
	End Sub

	Public Property DatakonfigProvider As IDatakonfigProvider Implements IXamlReplacer.DatakonfigProvider
	''' <summary>
	''' The constructor always assigns a provider, so this reads False only after a caller sets
	''' DatakonfigProvider to Nothing; SchemaProviderWasSet follows the same rule.
	''' </summary>
	Public ReadOnly Property DatakonfigProviderWasSet As Boolean
		Get
			Return DatakonfigProvider IsNot Nothing
		End Get
	End Property

	Public Property SchemaProvider As XamlSchemaProvider Implements IXamlReplacer.SchemaProvider

	Public ReadOnly Property SchemaProviderWasSet As Boolean
		Get
			Return Me.SchemaProvider IsNot Nothing
		End Get
	End Property

	Public Property Settings As XamlReplacerSettings Implements IXamlReplacer.Settings

	''' <summary>
	''' The order matters. Version blocks are resolved first, so text in a failed condition never
	''' reaches later steps. ReplaceTag pairs run next, so their replacements may themselves contain
	''' designer, user-tag, SDK or SimonDK placeholders. Includes come last, so each included schema
	''' is expanded by its own ReplaceAll call with the same pairs. A Nothing input returns
	''' ReplaceResult.Empty.
	''' </summary>
	Public Function ReplaceAll(inputS As String, isCacheable As Integer, Optional replaceTagArray As String() = Nothing) As ReplaceResult Implements IXamlReplacer.ReplaceAll
		Dim r = inputS
		Try
			If r Is Nothing Then
				Return ReplaceResult.Empty
			End If

			r = Me.ReplaceVersionTags(r, Me.CurrentVersion)
			r = Me.ReplaceReplaceTags(r, replaceTagArray)
			r = Me.ReplaceDesignerBindings(r, Me.Settings.UseFallbackValueForDesignerBindings)
			r = Me.ReplaceDesignerValues(r, Me.Settings.UseFallbackValueForDesignerBindings)
			r = Me.ReplaceUserTag(r)
			r = Me.ReplaceSDKs(r)
			r = Me.ReplaceSimonDKs(r)
			Return ReplaceIncludes(r, isCacheable, replaceTagArray)
		Catch ex As Exception
			LogError(ex, True)
		End Try
		' Reached only after an exception: the string as far as it got is returned with the
		' caller's cacheable flag and no include set.
		Return New ReplaceResult(r, isCacheable, Nothing)
	End Function

	''' <summary>
	''' Same pipeline as ReplaceAll, except that it calls the Lazy variants of the SDK and SimonDK
	''' steps.
	''' </summary>
	Public Function ReplaceAllLazy(inputS As String, isCacheable As Integer, Optional replaceTagArray As String() = Nothing) As ReplaceResult Implements IXamlReplacer.ReplaceAllLazy
		Dim r = inputS
		Try
			If r Is Nothing Then
				Return ReplaceResult.Empty
			End If

			r = Me.ReplaceVersionTags(r, Me.CurrentVersion)
			r = Me.ReplaceReplaceTags(r, replaceTagArray)
			r = Me.ReplaceDesignerBindings(r, Me.Settings.UseFallbackValueForDesignerBindings)
			r = Me.ReplaceDesignerValues(r, Me.Settings.UseFallbackValueForDesignerBindings)
			r = Me.ReplaceUserTag(r)
			r = Me.ReplaceSDKsLazy(r)
			r = Me.ReplaceSimonDKsLazy(r)
			Return ReplaceIncludes(r, isCacheable, replaceTagArray)
		Catch ex As Exception
			LogError(ex, True)
		End Try

		Return New ReplaceResult(r, isCacheable, Nothing)
	End Function

	''' <summary>
	''' Returns the live list, not a copy, so the caller sees later additions and later clears.
	''' </summary>
	Public Function GetErrorMessages() As List(Of String) Implements IXamlReplacer.GetErrorMessages
		Return _ErrorMessages
	End Function

	Public Sub ClearErrorMessages() Implements IXamlReplacer.ClearErrorMessages
		_ErrorMessages.Clear()
	End Sub

	''' <summary>
	''' Resolves a schema name through SchemaProvider and expands its bXAML with the full ReplaceAll
	''' pipeline, passing maybeStatic on as the cacheable flag.
	''' </summary>
	Friend Function ReplaceCachedSchema(schemaSName As String, maybeStatic As Integer, replaceTagArray As String()) As ReplaceResult
		If String.IsNullOrWhiteSpace(schemaSName) Then Return ReplaceResult.Empty

		Dim schema As clsSchemaXAML = Me.SchemaProvider.GetSchema(schemaSName)
		If schema IsNot Nothing Then
			Return Me.ReplaceAll(schema.bXAML, maybeStatic, replaceTagArray)
		End If

		' An unknown name is recorded in the error list and in the log, and the method returns
		' ReplaceResult.Empty.
		Dim errorMessage = String.Format("Schema {0} does not exist.", schemaSName)
		_ErrorMessages.Add(errorMessage)
		LogInfo(errorMessage, True)

		Return ReplaceResult.Empty
	End Function

	''' <summary>
	''' Replaces each &lt;SimonVis:simonInclude IncludeSchema="name" ReplaceTag="a|b"/&gt; tag (self-closing or
	''' with a closing tag) by the replaced XAML of that schema ("DK:name": the value of that data
	''' point). ReplaceTag holds search/replace pairs. The names of included schemas go into Includes.
	''' </summary>
	Friend Function ReplaceIncludes(inputS As String, isCacheable As Integer, replaceTagArray As String()) As ReplaceResult
		Dim includes As New HashSet(Of String)
		' For a self-closing tag, the lazy attribute part stops at the first "/>". Otherwise the
		' body ends at the first closing tag after the opening one.
		Dim includeRegex As New Regex("<SimonVis:simonInclude\b[^>]*?(/>|>[\s\S]*?</SimonVis:simonInclude>)")
		Dim result = includeRegex.Replace(inputS,
			Function(m As Match)
				Dim schemaName = Regex.Match(m.Value, "IncludeSchema=""([^""]*)""").Groups(1).Value
				Dim tagText = Regex.Match(m.Value, "ReplaceTag=""([^""]*)""").Groups(1).Value
				' A ReplaceTag without "|", or no ReplaceTag at all, falls back to the caller's
				' pairs. Example: ReplaceTag="Motor|M1|Nr|7" splits into four entries, so the
				' included schema has Motor replaced by M1 and Nr by 7.
				Dim tags = If(tagText.Contains("|"), tagText.Split("|"c), replaceTagArray)
				Dim included = If(schemaName.StartsWith("DK:"), HandleDKAsNewSchema(schemaName, tags), ReplaceCachedSchema(schemaName, isCacheable, tags))
				' The name is recorded with any "DK:" prefix. The included result's own names are
				' merged in, so the set covers every nesting level.
				includes.Add(schemaName)
				includes.UnionWith(included.Includes)
				' The lambda writes back to the captured parameter, so the flag returned below
				' reflects every include. Example: starting at 1, an include with MayBeStatic 0
				' gives 0, and a later include with 1 keeps 0.
				isCacheable = SetStaticVariable(isCacheable, included.MayBeStatic)
				Return included.Replacement
			End Function)
		Return New ReplaceResult(result, isCacheable, includes)
	End Function

	''' <summary>
	''' Handles "DK:name": it removes the prefix, creates the data point if it is unknown, and
	''' expands its LastValue as XAML through ReplaceAll.
	''' </summary>
	Friend Function HandleDKAsNewSchema(schemaSName As String, replaceTagArray As String()) As ReplaceResult
		If String.IsNullOrWhiteSpace(schemaSName) Then Return ReplaceResult.Empty

		' Passing 0 as the cacheable flag makes nested ReplaceIncludes calls keep 0, since
		' SetStaticVariable never leaves 0.
		Dim sMaybeStatic = 0
		' Replace removes every "DK:" occurrence, not only the leading one.
		schemaSName = schemaSName.Replace("DK:", "")
		Me.AddToDataKCollIfNotExists(schemaSName)

		Dim newDaKo = Me.DatakonfigProvider.GetDatakonfig(schemaSName)
		If newDaKo IsNot Nothing Then
			Dim inputS As String = newDaKo.LastValue
			Return Me.ReplaceAll(inputS, sMaybeStatic, replaceTagArray)
		End If

		Return ReplaceResult.Empty
	End Function

	''' <summary>
	''' Combines cacheable flags: 0 is sticky, and any other old value takes the new one. Example:
	''' (0, 1) gives 0, (1, 0) gives 0, (2, 1) gives 1.
	''' </summary>
	Public Shared Function SetStaticVariable(oldValue As Int32, newValue As Int32) As Int32
		If oldValue = 0 Then
			Return 0
		End If

		Return newValue
	End Function

	''' <summary>
	''' Replaces each $|SimonDK:name|$ with that data point's LastValue, or with the bare name when
	''' the provider returns none. Example: "$|SimonDK:Tank.Level|$" becomes the LastValue of
	''' Tank.Level. Names may hold letters, digits, spaces and _ # $ % @ . - but not "|".
	''' </summary>
	Public Function ReplaceSimonDKs(ByVal inputS As String) As String Implements IXamlReplacer.ReplaceSimonDKs
		' If the regex step throws, the error is logged and this empty string is returned in place
		' of the input.
		Dim sret As String = ""

		Try
			Dim myRegex As New Regex("\$\|SimonDK:([_ A-Za-z0-9#$%@\.\-]+)\|\$")
			Dim DKMatchEvaluator As New MatchEvaluator(
					Function(match As Match) As String
						If (match.Groups.Count > 1) Then
							Dim value As String = match.Groups(1).Value
							Dim returnValue As String = value
							Dim daKo As clsDataKonfig = Me.DatakonfigProvider.GetDatakonfig(value)
							If daKo IsNot Nothing Then
								returnValue = daKo.LastValue
							End If

							Return returnValue
						Else
							Return "[@xNetViewerDkNotFound]"
						End If
					End Function)

			Dim _stopwatch = New Stopwatch()
			_stopwatch.Start()
			sret = myRegex.Replace(inputS, DKMatchEvaluator)
			_stopwatch.Stop()
			If _DebuggerVersion Then LogInfo($"ReplaceSimonDKs: {_stopwatch.ElapsedMilliseconds}", True)
		Catch ex As Exception
			LogError(ex, True)
		End Try

		Return sret
	End Function

	Public Function ReplaceSDKs(ByVal inputS As String) As String Implements IXamlReplacer.ReplaceSDKs
		' As in ReplaceSimonDKs, a failure returns an empty string.
		Dim sRet As String = ""

		Try
			Dim myRegex As Regex = New Regex("\[SDK:([_ A-Za-z0-9#$%@\.\-]+)\]")
			Dim DKMatchEvaluator As MatchEvaluator = New MatchEvaluator(
					Function(match As Match) As String
						If (match.Groups.Count > 1) Then
							Dim value As String = match.Groups(1).Value
							If Me.DatakonfigProvider.GetDatakonfig(value) IsNot Nothing Then
								Return String.Format("[{0}]", value)
							End If
						End If

						Return "[@xNetViewerDkNotFound]"
					End Function)

			Dim _stopwatch = New Stopwatch()
			_stopwatch.Start()
			sRet = myRegex.Replace(inputS, DKMatchEvaluator)
			_stopwatch.Stop()
			If _DebuggerVersion Then LogInfo($"ReplaceSDKs: {_stopwatch.ElapsedMilliseconds}", True)
		Catch ex As Exception
			LogError(ex, True)
		End Try

		Return sRet
	End Function

	''' <summary>
	''' Same pattern, lookup and failure result as ReplaceSimonDKs.
	''' </summary>
	Public Function ReplaceSimonDKsLazy(inputS As String) As String Implements IXamlReplacer.ReplaceSimonDKsLazy
		Dim _sRet As String = ""

		Try
			Dim myRegex As New Regex("\$\|SimonDK:([_ A-Za-z0-9#$%@\.\-]+)\|\$")

			Dim DKMatchEvaluator As New MatchEvaluator(
					Function(match As Match) As String
						If match.Groups.Count > 1 Then

							Dim value As String = match.Groups(1).Value
							Dim returnValue As String = value

							Dim daKo As clsDataKonfig = Me.DatakonfigProvider.GetDatakonfig(value)
							If daKo IsNot Nothing Then
								returnValue = daKo.LastValue
							End If

							Return returnValue
						Else
							Return "[@xNetViewerDkNotFound]"
						End If
					End Function)

			Dim _stopwatch = New Stopwatch()
			_stopwatch.Start()

			_sRet = myRegex.Replace(inputS, DKMatchEvaluator)
			_stopwatch.Stop()
			If _DebuggerVersion Then LogInfo($"ReplaceSimonDKs: {_stopwatch.ElapsedMilliseconds}", True)
		Catch ex As Exception
			LogError(ex, True)
		End Try

		Return _sRet
	End Function

	''' <summary>
	''' Same pattern, lookup and failure result as ReplaceSDKs.
	''' </summary>
	Public Function ReplaceSDKsLazy(inputS As String) As String Implements IXamlReplacer.ReplaceSDKsLazy
		Dim _sRet = ""
		Try
			Dim myRegex As Regex = New Regex("\[SDK:([_ A-Za-z0-9#$%@\.\-]+)\]")
			Dim DKMatchEvaluator As MatchEvaluator = New MatchEvaluator(
					Function(match As Match) As String
						If match.Groups.Count > 1 Then
							Dim value As String = match.Groups(1).Value
							Dim daKo As clsDataKonfig = Me.DatakonfigProvider.GetDatakonfig(value)
							If daKo IsNot Nothing Then
								Return String.Format("[{0}]", value)
							End If
						End If

						Return "[@xNetViewerDkNotFound]"
					End Function)

			Dim _stopwatch = New Stopwatch()
			_stopwatch.Start()
			_sRet = myRegex.Replace(inputS, DKMatchEvaluator)
			_stopwatch.Stop()
			If _DebuggerVersion Then LogInfo($"ReplaceSDKsLazy: {_stopwatch.ElapsedMilliseconds}", True)
		Catch ex As Exception
			LogError(ex, True)
		End Try

		Return _sRet
	End Function

	Public Function ReplaceVersionTags(inputS As String, currentVersion As Version) As String Implements IXamlReplacer.ReplaceVersionTags
		Dim _sRet = ""

		Try
			' Group map: 2 operator, 3 version, 4 optional third part, 5 "!", 6 content, 7
			' fallback block with its ELSE marker, 8 fallback text. The lookahead in group 8 keeps
			' a fallback from running past the start of another VIEWERVERSION comment.
			Dim myRegex As Regex = New Regex("(\<\!--\s*\@VIEWERVERSION ([<>!=]=?)?\s*?(\d+\.\d+(\.\d+)?)(!)?\s*([\s\S]*?)@VIEWERVERSION\s*-->(((?:(?!\<\!--\s*\@VIEWERVERSION)[\S\s])*)\<\!--\s*\@VIEWERVERSION ELSE\s*--\>)?)")
			Dim VersionMatchEvaluator As MatchEvaluator = New MatchEvaluator(
					Function(match As Match) As String
						Dim groups As GroupCollection = match.Groups
						If Not groups.Count = 9 Then
							Return "<!-- invalid group count when trying to match -->"
						End If

						Dim versionOperator As String = groups(2).Value
						Dim xmlVersionString As String = groups(3).Value
						Dim xmlPrecision As String = groups(4).Value
						Dim xmlExclamationMark As String = groups(5).Value
						Dim xmlContent As String = groups(6).Value
						Dim xmlElseContent As String = groups(7).Value
						Dim xmlElseValue As String = groups(8).Value?.Trim()

						Dim hasPrecision As Boolean = Not String.IsNullOrWhiteSpace(xmlPrecision)
						Dim hasExclamationMark As Boolean = Not String.IsNullOrWhiteSpace(xmlExclamationMark) AndAlso xmlExclamationMark.Equals("!")
						Dim hasElse As Boolean = Not String.IsNullOrWhiteSpace(xmlElseContent)
						Dim requiredVersion As Version = Nothing

						If Not Version.TryParse(xmlVersionString, requiredVersion) Then
							Return "<!-- invalid version string -->"
						End If

						' The tag sets how many version parts count: "2.5" passes 2 and "2.5.3"
						' passes 3.
						Dim significantParts As Integer = 2
						If hasPrecision Then
							significantParts = 3
						End If

						' GreaterOrEqual applies when no operator is written or
						' GetVersionCompareOperator returns no value.
						Dim compareOperator As VersionCompareOperator = VersionCompareOperator.GreaterOrEqual

						Dim tempCompareOperator As VersionCompareOperator? = GetVersionCompareOperator(versionOperator)
						If tempCompareOperator.HasValue Then
							compareOperator = tempCompareOperator.Value
						End If

						Dim isTrue As Boolean = CheckVersions(currentVersion, requiredVersion, compareOperator, significantParts)
						' When the condition fails, "!" wins over a fallback and yields a visible
						' wrong-version box. Otherwise the trimmed fallback is used, and without
						' one the block is removed.
						If isTrue Then Return xmlContent

						If hasExclamationMark Then Return CreateWrongVersionContainer(currentVersion, requiredVersion, compareOperator)

						If hasElse Then Return xmlElseValue

						Return ""
					End Function)

			Dim _stopwatch = New Stopwatch()
			_stopwatch.Start()
			_sRet = myRegex.Replace(inputS, VersionMatchEvaluator)
			_stopwatch.Stop()
			If _DebuggerVersion Then LogInfo($"ReplaceVersionTags: {_stopwatch.ElapsedMilliseconds}", True)
		Catch ex As Exception
			LogError(ex, True)
		End Try

		Return _sRet
	End Function

	Public Function ReplacePlatformTags(inputS As String, platformTag As String) As String Implements IXamlReplacer.ReplacePlatformTags
		Dim _sRet = ""

		Try
			Dim myRegex As Regex = New Regex("(\<\!--\s*\@PLATFORM ([A-Za-z]+)([\s\S]*?)@PLATFORM -->?)")

			Dim PlatformMatchEvaluator As MatchEvaluator = New MatchEvaluator(
			Function(match As Match) As String
				Dim groups As GroupCollection = match.Groups

				Dim version As String = groups(2).Value
				Dim content As String = groups(3).Value

				' A Nothing platformTag throws here; the catch below logs it, and the method
				' returns an empty string.
				If (platformTag.Equals(version, StringComparison.InvariantCultureIgnoreCase)) Then
					Return content
				End If

				Return ""
			End Function)

			Dim _stopwatch = New Stopwatch()
			_stopwatch.Start()
			_sRet = myRegex.Replace(inputS, PlatformMatchEvaluator)
			_stopwatch.Stop()
			If _DebuggerVersion Then LogInfo($"ReplaceVersionTags: {_stopwatch.ElapsedMilliseconds}", True)
		Catch ex As Exception
			LogError(ex, True)
		End Try

		Return _sRet
	End Function


	''' <summary>
	''' Turns {Binding ConverterParameter=X} into plain X. With FallbackValue=Y present, it gives Y
	''' when useFallbackValue is set. Example: Text="{Binding ConverterParameter=Speed,
	''' FallbackValue=12}" becomes Text="Speed", or Text="12" with the flag. A failure returns the
	''' input unchanged.
	''' </summary>
	Friend Function ReplaceDesignerBindings(inputS As String, Optional useFallbackValue As Boolean = False) As String
		Dim result As String = inputS
		Try
			' The lazy first group grows only until ", FallbackValue=" or the closing brace
			' follows, so the parameter never takes in the fallback part. Matching ignores case
			' and stays on one line.
			Dim myRegex As Regex = New Regex("\{Binding\s+ConverterParameter=(.+?)(,\s+FallbackValue=(.*?))?\}", RegexOptions.IgnoreCase)

			Dim designerBindingEvaluator As MatchEvaluator = New MatchEvaluator(
			Function(match As Match) As String
				Dim xmlSourceName As String = match.Groups(1).Value
				Dim xmlValueOverideName As String = match.Groups(3).Value

				' Group.Value is never Nothing; it is "" for an unmatched group. So with
				' useFallbackValue set, a binding without a FallbackValue part keeps the
				' parameter name.
				If useFallbackValue AndAlso match.Groups(3).Success Then
					Return xmlValueOverideName
				End If

				Return xmlSourceName
			End Function)

			Dim _stopwatch = New Stopwatch()
			_stopwatch.Start()
			result = myRegex.Replace(inputS, designerBindingEvaluator)
			_stopwatch.Stop()
			If _DebuggerVersion Then LogInfo($"ReplaceDesignerBindings: {_stopwatch.ElapsedMilliseconds}", True)
		Catch ex As Exception
			LogError(ex, True)
		End Try

		Return result
	End Function

	''' <summary>
	''' Explicit interface member forwarding to the Friend method; the DesignerValues and UserTag
	''' pairs below work the same way.
	''' </summary>
	Private Function IXamlReplacer_ReplaceDesignerBindings(inputS As String, Optional useFallbackValue As Boolean = False) As String Implements IXamlReplacer.ReplaceDesignerBindings
		Return Me.ReplaceDesignerBindings(inputS, useFallbackValue)
	End Function

	''' <summary>
	''' Resolves (#)PARAM=a, DESIGNER=b(#) to a, or to b when useDesignerValue is set. Example:
	''' "(#)PARAM=Speed, DESIGNER=42(#)" gives "Speed" or "42". ReplaceAll passes the same setting
	''' it uses for designer bindings.
	''' </summary>
	Friend Function ReplaceDesignerValues(inputS As String, Optional useDesignerValue As Boolean = False) As String
		Dim result As String = inputS

		Try
			Dim myRegex As Regex = New Regex("\(\#\)PARAM=(.*?),\s*DESIGNER=(.*?)\(\#\)", RegexOptions.IgnoreCase)

			Dim designerBindingEvaluator As MatchEvaluator = New MatchEvaluator(
					Function(match As Match) As String
						Dim xmlSourceName As String = match.Groups(1).Value
						Dim xmlValueOverideName As String = match.Groups(2).Value

						' The DESIGNER group is not optional and Group.Value is never Nothing, so
						' with the flag set the DESIGNER text is always returned.
						If useDesignerValue AndAlso xmlValueOverideName IsNot Nothing Then
							Return xmlValueOverideName
						End If

						Return xmlSourceName
					End Function)

			Dim _stopwatch = New Stopwatch()
			_stopwatch.Start()
			result = myRegex.Replace(inputS, designerBindingEvaluator)
			_stopwatch.Stop()
			If _DebuggerVersion Then LogInfo($"ReplaceDesignerValues: {_stopwatch.ElapsedMilliseconds}", True)
		Catch ex As Exception
			LogError(ex, True)
		End Try

		Return result
	End Function

	Private Function IXamlReplacer_ReplaceDesignerValues(inputS As String, Optional useDesignerValue As Boolean = False) As String Implements IXamlReplacer.ReplaceDesignerValues
		Return Me.ReplaceDesignerValues(inputS, useDesignerValue)
	End Function

	''' <summary>
	''' Case-sensitive replacement of every $USERTAG$. String.Replace with a Nothing new value
	''' removes the placeholder.
	''' </summary>
	Friend Function ReplaceUserTag(inputS As String) As String
		If inputS.Contains("$USERTAG$") Then
			inputS = inputS.Replace("$USERTAG$", _UserTag)
		End If

		Return inputS
	End Function

	Private Function IXamlReplacer_ReplaceUserTag(inputS As String) As String Implements IXamlReplacer.ReplaceUserTag
		Return Me.ReplaceUserTag(inputS)
	End Function



	''' <summary>
	''' Applies replaceTagArray as search/replace pairs in order (entry 0 by 1, 2 by 3, and so on);
	''' an odd last entry is ignored. Pairs run one after another, so ["A","B","B","C"] turns "A"
	''' into "C". Whitespace-only input returns an empty string.
	''' </summary>
	Public Function ReplaceReplaceTags(inputS As String, replaceTagArray As String()) As String Implements IXamlReplacer.ReplaceReplaceTags
		If String.IsNullOrWhiteSpace(inputS) Then Return ""

		If replaceTagArray Is Nothing OrElse replaceTagArray.Length = 0 Then
			Return inputS
		End If

		Dim i = 1
		While replaceTagArray.Length >= i + 1
			' String.Replace throws on an empty search string; inside ReplaceAll that exception is
			' logged by its catch.
			inputS = inputS.Replace(replaceTagArray(i - 1), replaceTagArray(i))
			i += 2
		End While

		Return inputS
	End Function

	''' <summary>
	''' Ensures a data point exists for sName and returns it. An entry that already existed, or a
	''' new one that was cached, is marked ToRefresh = 1; an exception is logged and returns what
	''' was found so far.
	''' </summary>
	Friend Function AddToDataKCollIfNotExists(sName As String) As clsDataKonfig
		If String.IsNullOrEmpty(sName) Then Return Nothing

		Dim daKo As clsDataKonfig = Nothing
		Try
			daKo = Me.DatakonfigProvider.GetDatakonfig(sName)
			If daKo Is Nothing Then
				daKo = New clsDataKonfig()
				' A new entry goes into the cache only with a positive ID. Otherwise a temporary
				' numeric entry with value "0" is created and returned at once, skipping the
				' ToRefresh mark below.
				If daKo.ID > 0 Then
					_Cache.DKCacheAdd(daKo, False)
				Else
					Return AddTempDataKonfig(sName, sName, "0", clsDataKonfig.DataKonfigTyp._Numeric)
				End If
			End If

			daKo.ToRefresh = 1
		Catch ex As Exception
			LogError(ex, True)
		End Try

		Return daKo
	End Function

	''' <summary>
	''' Builds a data point from the given label, name and initial value, stores it in the cache and
	''' returns it. A parse failure is logged and returns Nothing without caching.
	''' </summary>
	Friend Function AddTempDataKonfig(Bez As String, sName As String, Value As String, Optional valtyp As clsDataKonfig.DataKonfigTyp = clsDataKonfig.DataKonfigTyp._nix) As clsDataKonfig
		Dim daKo As New clsDataKonfig

		Try
			daKo.bez = Bez
			daKo.ID = -999
			daKo.sName = sName
			daKo.ToRefresh = 0
			daKo.history = 0

			' _nix is stored as text with type _String. A type without a Case here is still
			' cached, but without a value or valuetyp. Double.Parse and DateTime.Parse use the
			' current culture.
			Select Case valtyp
				Case clsDataKonfig.DataKonfigTyp._Bool
					daKo.lastvaluebool(True, 1) = Int32.Parse(Value)
					daKo.valuetyp = clsDataKonfig.DataKonfigTyp._Bool
				Case clsDataKonfig.DataKonfigTyp._Integer
					daKo.lastvalueint(True, 1) = Int64.Parse(Value)
					daKo.valuetyp = clsDataKonfig.DataKonfigTyp._Integer
				Case clsDataKonfig.DataKonfigTyp._nix
					daKo.lastvaluetext(True, 1) = Value
					daKo.valuetyp = clsDataKonfig.DataKonfigTyp._String
				Case clsDataKonfig.DataKonfigTyp._Numeric
					daKo(True, 1) = Double.Parse(Value)
					daKo.valuetyp = clsDataKonfig.DataKonfigTyp._Numeric
				Case clsDataKonfig.DataKonfigTyp._String
					daKo.lastvaluetext(True, 1) = Value
					daKo.valuetyp = clsDataKonfig.DataKonfigTyp._String
				Case clsDataKonfig.DataKonfigTyp._XAML
					daKo.lastvaluetext(True, 1) = Value
					daKo.valuetyp = clsDataKonfig.DataKonfigTyp._XAML
				Case clsDataKonfig.DataKonfigTyp._DateTime
					daKo.lastvaluedatetime(True, 1) = DateTime.Parse(Value)
					daKo.valuetyp = clsDataKonfig.DataKonfigTyp._DateTime
			End Select

			_Cache.DKCacheAdd(daKo, False)
		Catch ex As Exception
			LogError(ex, True)
			daKo = Nothing
		End Try
		Return daKo
	End Function


	''' <summary>
	''' Dispatches to the Version extension methods; any operator outside these six gives False.
	''' </summary>
	Friend Shared Function CheckVersions(v1 As Version, v2 As Version, op As VersionCompareOperator, significantParts As Integer) As Boolean
		Select Case op
			Case VersionCompareOperator.Equal
				Return v1.IsEqualTo(v2, significantParts)
			Case VersionCompareOperator.NotEqual
				Return v1.IsNotEqualTo(v2, significantParts)
			Case VersionCompareOperator.Greater
				Return v1.IsGreaterThan(v2, significantParts)
			Case VersionCompareOperator.GreaterOrEqual
				Return v1.IsGreaterOrEqualThan(v2, significantParts)
			Case VersionCompareOperator.Less
				Return v1.IsLessThan(v2, significantParts)
			Case VersionCompareOperator.LessOrEqual
				Return v1.IsLessOrEqualThan(v2, significantParts)
		End Select

		Return False
	End Function

	''' <summary>
	''' Builds a bordered XAML box stating the required and current versions, used when a "!"
	''' version block fails. The operator text is the first entry from GetVersionOperator, or
	''' nothing when there is none. Doubled braces yield the literal braces of the DynamicResource
	''' markup.
	''' </summary>
	Friend Shared Function CreateWrongVersionContainer(currentVersion As Version, requiredVersion As Version, Optional compareOperator As VersionCompareOperator = VersionCompareOperator.GreaterOrEqual) As String
		Dim operators As String() = compareOperator.GetVersionOperator()
		Dim operatorString As String = If(operators IsNot Nothing AndAlso operators.Length > 0, operators(0), "")

		Return $"<!-- autogenerated control -->
<Border
            Margin=""5""
            Background=""{{DynamicResource MahApps.Brushes.ThemeBackground}}""
            BorderBrush=""{{DynamicResource MahApps.Brushes.Accent}}""
            BorderThickness=""2""
            CornerRadius=""5"">
            <StackPanel HorizontalAlignment=""Center"" VerticalAlignment=""Center"">
                <TextBlock FontWeight=""bold"" Text=""Wrong version"" Foreground=""{{DynamicResource MahApps.Brushes.IdealForeground}}""/>
                <TextBlock Text=""Required: {operatorString}{requiredVersion}"" Foreground=""{{DynamicResource MahApps.Brushes.IdealForeground}}"" />
                <TextBlock Text=""Current: {currentVersion}"" Foreground=""{{DynamicResource MahApps.Brushes.IdealForeground}}"" />
            </StackPanel>
        </Border>"
	End Function

	''' <summary>
	''' Changes the version used by later ReplaceAll calls on this instance until
	''' RestoreCurrentVersion.
	''' </summary>
	Public Sub SetCurrentVersion(currentVersion As Version) Implements IXamlReplacer.SetCurrentVersion
		Me.CurrentVersion = currentVersion
		Trace.TraceInformation($"Current version for version comparisons has been set to {currentVersion}")
	End Sub

	Public Sub RestoreCurrentVersion() Implements IXamlReplacer.RestoreCurrentVersion
		Me.CurrentVersion = _AssemblyVersion
		Trace.TraceInformation($"Current version for version comparisons has been set to {Me.CurrentVersion}")
	End Sub


End Class

''' <summary>
''' A single flag drives both designer steps in ReplaceAll.
''' </summary>
Public Class XamlReplacerSettings

	Public Property UseFallbackValueForDesignerBindings As Boolean

End Class


''' <summary>
''' Keeps a name-to-schema dictionary in step with the cache's schema collection and can fetch
''' unknown schemas through an optional function.
''' </summary>
Public Class XamlSchemaProvider
	Private ReadOnly _Cache As clsCacheBase
	Private ReadOnly _Schemas As New Dictionary(Of String, clsSchemaXAML)
	Private ReadOnly _ProviderFunction As Func(Of String, clsSchemaXAML)
	Private ReadOnly _HasProviderFunction As Boolean

	Public Sub New(cache As clsCacheBase, Optional providerFunction As Func(Of String, clsSchemaXAML) = Nothing)
		_Cache = cache
		_HasProviderFunction = providerFunction IsNot Nothing
		' GetSchema checks _HasProviderFunction first, so this lambda returning Nothing is never
		' called.
		_ProviderFunction = If(providerFunction, Function(x As String) CType(Nothing, clsSchemaXAML))

		UpdateSchemaCollection()
		' Every change to the cache collection rebuilds the whole dictionary, and the subscription
		' keeps this provider referenced by that collection.
		AddHandler cache.CachedSchemaXAML.CollectionChanged, AddressOf CacheCollectionChangedHandler
	End Sub

	''' <summary>
	''' Looks up by exact, case-sensitive name. On a miss with a function, it fetches the schema,
	''' stores it under its own sName and adds it to the cache; if that Add raises
	''' CollectionChanged, the rebuilt dictionary still contains it. A miss without a function
	''' returns Nothing.
	''' </summary>
	Public Function GetSchema(schemaName As String) As clsSchemaXAML
		Dim schema As clsSchemaXAML = Nothing
		If _Schemas.TryGetValue(schemaName, schema) Then Return schema
		If _HasProviderFunction Then
			schema = _ProviderFunction(schemaName)
			If schema IsNot Nothing Then
				_Schemas(schema.sName) = schema
				_Cache.CachedSchemaXAML.Add(schema)
			End If
		End If
		Return schema
	End Function

	Private Sub UpdateSchemaCollection()
		' Rebuilds from scratch, and with duplicate sNames the last one wins. If enumeration
		' throws, the error is traced and the dictionary keeps only the entries added before that
		' point.
		_Schemas.Clear()

		Try
			For Each schema As clsSchemaXAML In _Cache.CachedSchemaXAML
				_Schemas(schema.sName) = schema
			Next
		Catch ex As Exception
			Trace.TraceError("Error while updating schema collection", ex)
		End Try
	End Sub

	Private Sub CacheCollectionChangedHandler(sender As Object, e As NotifyCollectionChangedEventArgs)
		UpdateSchemaCollection()
	End Sub
End Class
