' Helpers for comma-separated text. ConvertToCSV joins items, optionally wrapping each through
' GetBoundedWord. ConvertCSVToList splits text back into a list, optionally stripping bounding
' characters through RemoveBoundingChars. ConvertFirstLetterToCapital normalises a single word in
' place.
Imports System.Text
Imports ActiveDirectory

Namespace ARKADCollectionCOM.Support
	Public Class DataUtilities
		Private Const MODULE_NAME As String = "ARKAD.Support.DataUtilities"

		''' <summary>
		''' A comma is appended after every item and the last one is then dropped, e.g. {"a","b"}
		''' with bounding gives "[a],[b]". An empty item still adds its comma, so {"a",""} gives
		''' "a,". Null or empty lists give an empty string.
		''' </summary>
		Public Shared Function ConvertToCSV(ByVal List As List(Of String), Optional ByVal IsWordToBound As Boolean = False) As String
			Try
				Dim sbCSV As New StringBuilder()
				If List IsNot Nothing AndAlso List.Count > 0 Then
					For Each strItem As String In List
						sbCSV.Append(If(IsWordToBound, GetBoundedWord(strItem, Nothing), strItem))
						sbCSV.Append(",")
					Next
					If sbCSV.Length > 0 Then
						sbCSV = sbCSV.Remove(sbCSV.Length - 1, 1)
						Return sbCSV.ToString()
					End If
				Else
					Return String.Empty
				End If
			Catch ex As Exception
				DirectoryHelpers.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "ConvertToCSV")
				Return String.Empty
			End Try
			Return String.Empty
		End Function

		Public Shared Function ConvertCSVToList(ByVal CSV As String, Optional ByVal arrBoundedRemovalChars As Char() = Nothing) As List(Of String)
			Dim arrValues As String() = Nothing
			If CSV.Length < 1 Then
				Return Nothing
			End If
			If CSV.Contains(",") Then
				' Empty fields are dropped and nothing is trimmed, so "a,,b" gives {"a","b"} and
				' "a, b" gives {"a"," b"}.
				arrValues = CSV.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
			Else
				arrValues = New String() {CSV}
			End If
			If arrBoundedRemovalChars IsNot Nothing Then
				Dim lstValues As New List(Of String)(arrValues)
				ReDim arrValues(arrValues.Length - 1)
				For intIndex As Integer = 0 To lstValues.Count - 1
					arrValues(intIndex) = RemoveBoundingChars(lstValues(intIndex), arrBoundedRemovalChars)
				Next
			End If
			If arrValues IsNot Nothing Then
				Return New List(Of String)(arrValues)
			End If
			Return Nothing
		End Function

		Private Shared Function RemoveBoundingChars(ByVal strWord As String, ByVal arrChars As Char()) As String
			' Keeps only the first non-empty piece, e.g. "[x]" split on '[' and ']' gives "x", and
			' "[a]b" gives "a".
			Dim arrParts As String() = strWord.Split(arrChars, StringSplitOptions.RemoveEmptyEntries)
			Return arrParts(0)
		End Function

		''' <summary>
		''' Trims and lowercases the whole word, then uppercases its first letter, so "  hELLO "
		''' becomes "Hello". Null or whitespace-only input is left as it was.
		''' </summary>
		Public Shared Sub ConvertFirstLetterToCapital(ByRef strWord As String)
			Dim strTemp As String = strWord
			If Not String.IsNullOrWhiteSpace(strTemp) Then
				strTemp = strTemp.Trim()
				strTemp = strTemp.ToLower()
				Dim chFirst As Char = strTemp(0)
				chFirst = Char.ToUpper(chFirst)
				strTemp = strTemp.Remove(0, 1)
				strWord = CStr(chFirst) & strTemp
			End If
		End Sub

		''' <summary>
		''' Without bounds, the word is wrapped in square brackets. Otherwise arrBounds must hold at
		''' least two entries, used as prefix and suffix. Null or empty words give an empty string.
		''' </summary>
		Public Shared Function GetBoundedWord(ByVal strWordToBound As String, Optional ByVal arrBounds As String() = Nothing) As String
			If Not String.IsNullOrEmpty(strWordToBound) Then
				If arrBounds Is Nothing Then
					Return "[" & strWordToBound & "]"
				End If
				Return arrBounds(0) & strWordToBound & arrBounds(1)
			End If
			Return String.Empty
		End Function
	End Class
End Namespace
