' Builds a case-insensitive lookup of translations from the multi-line text in input, then returns
' a translated string for Italian, English or Spanish. The first tag name on each line becomes the
' key, and that line's it, en and es quoted attributes become the values. The cache is filled
' once, lazily and under a lock. Both the shared constructor and InitAllTranslations fill it
' before Traduci reads from it.
Imports System.Collections.Generic
Imports System.IO
Imports System.Text.RegularExpressions

Partial Public Class Traduzioni
	Private Class TranslationEntry
		Public Property It As String = String.Empty
		Public Property En As String = String.Empty
		Public Property Es As String = String.Empty
	End Class

	Private Shared ReadOnly CacheLock As New Object()
	Private Shared ReadOnly TranslationCache As New Dictionary(Of String, TranslationEntry)(StringComparer.OrdinalIgnoreCase)
	''' <summary>
	''' Captures the first tag name after '&lt;', so a line starting "&lt;title it=..." yields the
	''' key "title".
	''' </summary>
	Private Shared ReadOnly KeyRegex As New Regex("<\s*([^\s/>]+)", RegexOptions.IgnoreCase)

	Shared Sub New()
		EnsureCache()
	End Sub

	Public Shared Sub InitAllTranslations()
		EnsureCache()
	End Sub

	Public Shared Function Traduci(ByVal valore As String, ByVal lingua As String) As String
		Dim chiave As String = (If(valore, String.Empty)).Trim()
		If chiave.Length = 0 Then
			Return String.Empty
		End If

		Dim langNorm As String = (If(lingua, String.Empty)).Trim().ToLowerInvariant()

		EnsureCache()

		Dim entry As TranslationEntry = Nothing
		' An unknown key returns an empty string, not the key itself.
		If Not TranslationCache.TryGetValue(chiave, entry) Then
			Return String.Empty
		End If

		Dim traduzione As String = String.Empty
		Select Case langNorm
			Case "it"
				traduzione = entry.It
			Case "en"
				traduzione = entry.En
			Case "es"
				traduzione = entry.Es
			Case Else
				traduzione = String.Empty
		End Select

		' An unsupported language, or an empty value for the requested one, falls back to English,
		' then Italian, then Spanish. For example, "fr" on an entry with only It set returns the
		' Italian text.
		If String.IsNullOrEmpty(traduzione) Then
			If Not String.IsNullOrEmpty(entry.En) Then
				traduzione = entry.En
			ElseIf Not String.IsNullOrEmpty(entry.It) Then
				traduzione = entry.It
			Else
				traduzione = entry.Es
			End If
		End If

		Return traduzione
	End Function

	Private Shared Sub EnsureCache()
		' The unlocked check skips locking once the cache is filled. The check inside the lock
		' stops a thread that was waiting from parsing the text again.
		If _cacheInitialized Then Return

		SyncLock CacheLock
			If _cacheInitialized Then Return

			Using reader As New StringReader(input)
				Dim line As String = reader.ReadLine()
				While line IsNot Nothing
					Dim match As Match = KeyRegex.Match(line)
					If match.Success AndAlso match.Groups.Count > 1 Then
						Dim key As String = match.Groups(1).Value
						' For duplicate keys the first line wins.
						If Not TranslationCache.ContainsKey(key) Then
							TranslationCache(key) = New TranslationEntry() With {
								.It = GetAttr(line, "it"),
								.En = GetAttr(line, "en"),
								.Es = GetAttr(line, "es")
							}
						End If
					End If
					line = reader.ReadLine()
				End While
			End Using

			_cacheInitialized = True
		End SyncLock
	End Sub

	Private Shared Function GetAttr(ByVal line As String, ByVal attr As String) As String
		' Returns the text between the quotes after attr=, or an empty string when the attribute
		' is absent.
		Dim value As Match = Regex.Match(line, attr & "=""([^""]*)""", RegexOptions.IgnoreCase)
		If value.Success AndAlso value.Groups.Count > 1 Then
			Return value.Groups(1).Value
		End If

		Return String.Empty
	End Function
End Class
