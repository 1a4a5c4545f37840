' Stateless string, path and byte-array helpers built mostly on the 1-based VB runtime calls Mid,
' InStr, Left and Right, mixed in places with 0-based Substring. Some helpers build on others:
' RemoveBracketedText runs RemoveDuplicateSpaces and then RemoveTrailingSpace, ConvertToFileName2
' tests each character with IsAllowedFileNameCharacter, and randomString filters random bytes
' through ISAlphaNumric, which combines the three range checks. Option Strict Off lets Integer
' results such as InStr positions act as If conditions.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic
Imports System
Imports System.Text
Imports System.Runtime.InteropServices
Namespace ZALBEREX
Module modGeneralStringFunctions
    Public Function GetShortFileName(ByVal Path As String) As String
        Const BufferSize As Integer = 1024
        Dim sb As New StringBuilder(BufferSize)
        ' A zero return from the Win32 call means failure, which becomes an exception. Any nonzero
        ' count is taken as success and the buffer text is returned.
        Dim result As Integer = modGeneralStringFunctions.GetShortPathName(Path, sb, BufferSize)
        If result Then
            Return sb.ToString()
        Else
            Throw New Exception("Failed to return a short path")
        End If
    End Function
    ''' <summary>
    ''' The Unicode declaration binds to the wide-character entry point. The StringBuilder receives
    ''' the short path, and bufferSize is its capacity in characters.
    ''' </summary>
    Declare Unicode Function GetShortPathName Lib "kernel32.dll" Alias "GetShortPathNameW" (ByVal longPath As String, _
        <MarshalAs(UnmanagedType.LPTStr)> ByVal ShortPath As System.Text.StringBuilder, _
        <MarshalAs(UnmanagedType.U4)> ByVal bufferSize As Integer) As Integer
	''' <summary>
	''' Pads on the left only: 42 with leadingZ 5 gives "00042". A value already that long or longer
	''' is returned whole, never cut.
	''' </summary>
	Public Function NumToStringWLZ(ByVal val As Long, ByVal leadingZ As Integer) As String
		Dim str As String
		Dim zstr As String
		str = CStr(val)
		If Len(str) < leadingZ Then
			zstr = StrDup(leadingZ - (Len(str)), "0"c)
			NumToStringWLZ = zstr & str
		Else
			NumToStringWLZ = str
		End If
	End Function
	Public Function StripExtension(ByVal fileName As String) As String
		Dim i As Long
		' The loop scans back from the end to the last dot, so "a.b.txt" becomes "a.b". A name
		' with no dot is returned unchanged.
		If InStr(1, fileName, ".") Then
			i = Len(fileName)
			Do Until i < 1
				If Mid(fileName, i, 1) = "." Then Exit Do
				i = i - 1
			Loop 
			StripExtension = Left(fileName, i - 1)
		Else
			StripExtension = fileName
		End If
	End Function
	Public Function GetExtension(ByVal fileName As String) As String
		Dim i As Long
		If InStr(1, fileName, ".") Then
			i = Len(fileName)
			Do Until i < 1
				If Mid(fileName, i, 1) = "." Then Exit Do
				i = i - 1
			Loop 
			' With "a.b.txt" the last dot is at 4, so the rightmost 7 - 4 = 3 characters, "txt",
			' are returned. A name with no dot comes back whole, not as an empty string.
			GetExtension = Right(fileName, Len(fileName) - i)
		Else
			GetExtension = fileName
		End If
	End Function
	Public Function TrailingSlash(ByVal MyString As String) As String
		' Either slash counts as already present, and an empty string becomes "\".
		If Right(MyString, 1) <> "\" And Right(MyString, 1) <> "/" Then MyString = MyString & "\"
		TrailingSlash = MyString
	End Function
	Public Function RemoveTrailingSlash(ByVal MyString As String) As String
		' Only one trailing backslash is removed; a trailing forward slash is kept.
		If Right(MyString, 1) = "\" Then
			RemoveTrailingSlash = Left(MyString, Len(MyString) - 1)
		Else
			RemoveTrailingSlash = MyString
		End If
	End Function
	Public Function TrimNull(ByVal MyString As String) As String
		Dim Pos As Integer
		' Everything from the first null character on is cut, so "abc" & vbNullChar & "x" gives
		' "abc".
		Pos = InStr(MyString, vbNullChar)
		If Pos Then
			TrimNull = Left(MyString, Pos - 1)
		Else
			TrimNull = MyString
		End If
	End Function
	''' <summary>
	''' Removes only trailing spaces, not tabs or leading spaces; a string of all spaces gives "".
	''' </summary>
	Public Function TrimSpaces(ByVal MyString As String) As String
		Dim i As Long
		i = Len(MyString)
		Do Until i < 1
			If Mid(MyString, i, 1) <> " " Then Exit Do
			i = i - 1
		Loop 
		TrimSpaces = Left(MyString, i)
	End Function
	Public Function RemoveBracketedText(ByVal str As String) As String
		Dim oldstr As String
		Dim startb As Integer
		Dim endb As Long
		Dim c As String
		
		c = str
		startb = 1
		' Each pass removes from the next "(" through the first ")" after it, and startb keeps its
		' place so the search resumes where text was cut. An unmatched "(" truncates the rest. "a
		' (b) c" becomes "a  c" here and "a c" after the space cleanup below.
		Do Until startb = 0
			oldstr = c
			startb = InStr(startb, c, "(")
			If startb = 0 Then Exit Do
			endb = InStr(startb, c, ")")
			If endb = 0 Then
				c = Left(c, startb - 1)
			Else
				c = Left(c, startb - 1) & Right(c, Len(c) - endb)
			End If
		Loop 
		
		str = RemoveDuplicateSpaces(c)
		RemoveBracketedText = RemoveTrailingSpace(str)
	End Function
	''' <summary>
	''' Each pass deletes one character of the first double space and searches again, so a run of
	''' four spaces needs three passes to leave one.
	''' </summary>
	Public Function RemoveDuplicateSpaces(ByVal str As String) As String
		Dim pos As Long
		Dim c As String
		
		c = str
		
		RemoveDuplicateSpaces = c
		pos = 1
		Do Until pos = 0
			pos = InStr(1, c, "  ")
			If pos = 0 Then Exit Do
			c = Left(c, pos - 1) & Right(c, Len(c) - pos)
			RemoveDuplicateSpaces = c
		Loop 
	End Function
	Public Function RemoveTrailingSpace(ByVal str As String) As String
		' Only one trailing space is removed, which is enough in RemoveBracketedText because runs
		' of spaces are collapsed first.
		If Right(str, 1) = " " Then
			RemoveTrailingSpace = Left(str, Len(str) - 1)
		Else
			RemoveTrailingSpace = str
		End If
	End Function
	''' <summary>
	''' Drops leading characters below code 32. The string must contain a character at or above 32,
	''' because Asc needs a non-empty string.
	''' </summary>
	Public Function RemoveLeadingJunk(ByVal str As String) As String
		Do Until Asc(Left(str, 1)) >= 32
			str = Right(str, str.Length - 1)
		Loop 
		RemoveLeadingJunk = str
	End Function
	Public Function GetFilenameFromPathFile(ByVal Path As String) As String
		Dim startb As Integer
		If Not (Path Is Nothing) Then
			startb = Len(Path)
			' startb ends as the 1-based position of the last slash, which is also the 0-based
			' index just after it. "C:\a\b.txt" gives 5 and returns "b.txt", while a path with no
			' slash gives 0 and returns the whole string.
			Do Until startb < 1
				If Mid(Path, startb, 1) = "\" Or Mid(Path, startb, 1) = "/" Then Exit Do
				startb = startb - 1
			Loop 
			GetFilenameFromPathFile = Path.Substring(startb, Len(Path) - startb)
		Else
			GetFilenameFromPathFile = ""
		End If
	End Function
	Public Function GetPathFromPathFile(ByVal Path As String) As String
		Dim startb As Integer
		If Not (Path Is Nothing) Then
			startb = Len(Path)
			Do Until startb < 1
				If Mid(Path, startb, 1) = "\" Or Mid(Path, startb, 1) = "/" Then Exit Do
				startb = startb - 1
			Loop 
			' Unlike the filename split, this keeps the slash: "C:\a\b.txt" gives "C:\a\", and a
			' path with no slash gives "".
			GetPathFromPathFile = Path.Substring(0, startb)
		Else
			GetPathFromPathFile = ""
		End If
	End Function
	Public Function GetVolumeFromPathFile(ByVal Path As String) As String
		Dim startb As Integer
		If Not (Path Is Nothing) Then
			startb = 1
			' Scans forward to the first slash and keeps it, so "C:\a" gives "C:\".
			Do Until startb > Len(Path)
				If Mid(Path, startb, 1) = "\" Or Mid(Path, startb, 1) = "/" Then Exit Do
				startb = startb + 1
			Loop 
			GetVolumeFromPathFile = Path.Substring(0, startb)
		Else
			GetVolumeFromPathFile = ""
		End If
	End Function
	Public Function ConvertStringToByteArray(ByVal str As String) As Byte()
		' The array gets one more element than the string has characters, so its last byte stays
		' zero. Characters above 255 become underscores: "Aé€" gives 65, 233, 95, 0.
		Dim arr(str.Length) As Byte
		
		Dim i As Integer
		For i = 0 To str.Length - 1
			If AscW(str.Chars(i)) < 256 Then
				arr(i) = CByte(AscW(str.Chars(i)))
			Else
				arr(i) = Asc("_"c)
			End If
		Next 
		Return arr
	End Function
	Public Function ConvertByteArrayToString(ByVal ByteArray() As Byte) As String
		Dim i As Long
		Dim r As String
		r = ""
		For i = LBound(ByteArray) To UBound(ByteArray)
			' Printable ASCII from 32 to 127 is kept, and so are LF and CR. Every other byte
			' becomes a space, so the result has one character per byte.
			If (ByteArray(i) >= Asc(" ") And ByteArray(i) < 128) Or (ByteArray(i) = 10 Or ByteArray(i) = 13) Then
				r = r & Chr(ByteArray(i))
			Else
				r = r & " "
			End If
		Next 
		ConvertByteArrayToString = r
	End Function
	Public Function ConvertByteArrayToStringEX(ByVal ByteArray() As Byte, ByVal start As Integer, ByVal length As Integer) As String
		Dim i As Long
		Dim r As String
		r = ""
		' Unlike the whole-array version, CR and LF become spaces here. The range start to start +
		' length - 1 is not clamped, so the caller must keep it inside the array.
		For i = start To start + length - 1
			If ByteArray(i) >= Asc(" ") And ByteArray(i) < 128 Then
				r = r & Chr(ByteArray(i))
			Else
				r = r & " "
			End If
		Next 
		ConvertByteArrayToStringEX = r
	End Function
	Public Function ConvertByteArrayNullTermToString(ByVal ByteArray() As Byte) As String
		Dim i As Long
		Dim r As String
		r = ""
		For i = LBound(ByteArray) To UBound(ByteArray)
			If ByteArray(i) >= Asc(" ") And ByteArray(i) < 128 Then
				r = r & Chr(ByteArray(i))
			Else
				' The first zero byte ends the string, and other non-printable bytes become
				' spaces.
				If ByteArray(i) = 0 Then Exit For
				r = r & " "
			End If
		Next 
		ConvertByteArrayNullTermToString = r
	End Function
	Public Function ConvertByteArrayBlockToString(ByVal ByteArray() As Byte, ByVal Index As Long, ByVal Length As Long) As String
		Dim i As Long
		Dim r As String
		
		r = ""
		' An Index at or past UBound yields "". Length is clamped to the array end, so with UBound
		' 9, Index 6 and Length 10 it becomes 4 and bytes 6 to 9 are read.
		If UBound(ByteArray) > Index Then
			If UBound(ByteArray) < (Index + Length) Then
				Length = UBound(ByteArray) - Index + 1
			End If
			For i = Index To Index + Length - 1
				If ByteArray(i) >= Asc(" ") And ByteArray(i) < 128 Then
					r = r & Chr(ByteArray(i))
				Else
					r = r & " "
				End If
			Next 
		Else
			r = ""
		End If
		
		ConvertByteArrayBlockToString = r
	End Function
	Public Function IsAlphaU(ByVal Cvalue As Integer) As Boolean
		' The strict bounds give codes 65 to 90, A to Z. The sibling checks give 97 to 122 and 48
		' to 57.
		If Cvalue > Asc("@") And Cvalue < Asc("[") Then
			IsAlphaU = True
		Else
			IsAlphaU = False
		End If
	End Function
	Public Function IsAlphaL(ByVal Cvalue As Integer) As Boolean
		If Cvalue > Asc("`") And Cvalue < Asc("{") Then
			IsAlphaL = True
		Else
			IsAlphaL = False
		End If
	End Function
	Public Function IsNumric(ByVal Cvalue As Integer) As Boolean
		If Cvalue > Asc("/") And Cvalue < Asc(":") Then
			IsNumric = True
		Else
			IsNumric = False
		End If
	End Function
	Public Function IsNumricStr(ByVal str As String) As Boolean
		Dim i As Integer
		IsNumricStr = True
		' An empty string is not numeric, and any character outside 0 to 9 fails, including signs
		' and decimal points.
		If str <> "" Then
			For i = 0 To Len(str) - 1
				If Not IsNumric(Asc(str.Substring(i, 1))) Then
					IsNumricStr = False
					Exit For
				End If
			Next 
		Else
			IsNumricStr = False
		End If
	End Function
	Public Function ISAlphaNumric(ByVal Cvalue As Integer) As Boolean
		If IsAlphaU(Cvalue) Or IsAlphaL(Cvalue) Or IsNumric(Cvalue) Then
			ISAlphaNumric = True
		Else
			ISAlphaNumric = False
		End If
	End Function
	Public Function ISAllowedChr(ByVal Cvalue As Integer) As Boolean
		' Accepts codes 32 to 46, space through the period; the slash is excluded.
		If Cvalue >= Asc(" ") And Cvalue < Asc("/") Then
			ISAllowedChr = True
		Else
			ISAllowedChr = False
		End If
	End Function
	Public Function randomString(ByVal size As Long) As String
		Dim i As Long
		Dim CV As Integer
		Dim str As String
		Dim rb(0) As Byte
		Dim rng As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RandomNumberGenerator.Create()
		
		str = ""
		i = 0
		Do 
			rng.GetBytes(rb)
			' Mod 128 folds 0 to 255 into two copies of 0 to 127, so each of the 62 alphanumeric
			' codes is equally likely and other codes are redrawn. A size of zero or less still
			' returns one character, because the count is checked only after a character is added.
			CV = rb(0) Mod 128
			If ISAlphaNumric(CV) Then
				str = str & Chr(CV)
				i = i + 1
				If i >= size Then Exit Do
			End If
		Loop 
		randomString = str
	End Function
	Public Function RemoveDoubleSlash(ByVal str As String) As String
		' This applies only when a drive letter and colon are followed by two backslashes:
		' "C:\\dir" drops its fourth character and becomes "C:\dir".
		If InStr(1, str, ":\\") = 2 Then
			RemoveDoubleSlash = Left(str, 3) & Right(str, Len(str) - 4)
		Else
			RemoveDoubleSlash = str
		End If
	End Function
	Public Function IsAllowedFileNameCharacter(ByVal mchar As String) As Boolean
		IsAllowedFileNameCharacter = True
		If mchar = "" Then
			IsAllowedFileNameCharacter = False
		End If
		' Only the first character is tested, and an empty string is not allowed.
		Select Case Left(mchar, 1)
			Case "\", "/", ":", "*", "?", """", "<", ">", "|"
				IsAllowedFileNameCharacter = False
		End Select
	End Function
	Public Function ConvertToFileName(ByVal fileName As String) As String
		ConvertToFileName = fileName
	End Function
	Public Function ConvertToFileName2(ByVal fileName As String) As String
		Dim i As Integer
		Dim result As String
		
		result = ""
		For i = 1 To Len(fileName)
			If IsAllowedFileNameCharacter(Mid(fileName, i, 1)) = True Then
				result = result & Mid(fileName, i, 1)
			ElseIf Asc(Mid(fileName, i, 1)) <> 34 Then 
				result = result & "-"
			End If
		Next 
		
		ConvertToFileName2 = result
	End Function
	Public Function ConvertToXML(ByVal str As String) As String
		Dim i As Integer
		Dim result As String
		result = ""
		For i = 1 To Len(str)
			' Each listed character becomes its decimal numeric character reference, so "a&b"
			' gives "a&#38;b". All other characters pass through.
			If Mid(str, i, 1) = "!" Then
				result = result & "&#33;"
			ElseIf Mid(str, i, 1) = """" Then 
				result = result & "&#34;"
			ElseIf Mid(str, i, 1) = "#" Then 
				result = result & "&#35;"
			ElseIf Mid(str, i, 1) = "$" Then 
				result = result & "&#36;"
			ElseIf Mid(str, i, 1) = "%" Then 
				result = result & "&#37;"
			ElseIf Mid(str, i, 1) = "&" Then 
				result = result & "&#38;"
			ElseIf Mid(str, i, 1) = "'" Then 
				result = result & "&#39;"
			ElseIf Mid(str, i, 1) = "(" Then 
				result = result & "&#40;"
			ElseIf Mid(str, i, 1) = ")" Then 
				result = result & "&#41;"
			ElseIf Mid(str, i, 1) = "*" Then 
				result = result & "&#42;"
			ElseIf Mid(str, i, 1) = "+" Then 
				result = result & "&#43;"
			ElseIf Mid(str, i, 1) = "," Then 
				result = result & "&#44;"
			ElseIf Mid(str, i, 1) = "-" Then 
				result = result & "&#45;"
			ElseIf Mid(str, i, 1) = "." Then 
				result = result & "&#46;"
			ElseIf Mid(str, i, 1) = "/" Then 
				result = result & "&#47;"
			ElseIf Mid(str, i, 1) = ":" Then 
				result = result & "&#58;"
			ElseIf Mid(str, i, 1) = ";" Then 
				result = result & "&#59;"
			ElseIf Mid(str, i, 1) = "<" Then 
				result = result & "&#60;"
			ElseIf Mid(str, i, 1) = "=" Then 
				result = result & "&#61;"
			ElseIf Mid(str, i, 1) = ">" Then 
				result = result & "&#62;"
			ElseIf Mid(str, i, 1) = "?" Then 
				result = result & "&#63;"
			ElseIf Mid(str, i, 1) = "@" Then 
				result = result & "&#64;"
			ElseIf Mid(str, i, 1) = "[" Then 
				result = result & "&#91;"
			ElseIf Mid(str, i, 1) = "\" Then 
				result = result & "&#92;"
			ElseIf Mid(str, i, 1) = "]" Then 
				result = result & "&#93;"
			ElseIf Mid(str, i, 1) = "^" Then 
				result = result & "&#94;"
			ElseIf Mid(str, i, 1) = "_" Then 
				result = result & "&#95;"
			ElseIf Mid(str, i, 1) = "`" Then 
				result = result & "&#96;"
			ElseIf Mid(str, i, 1) = "{" Then 
				result = result & "&#123;"
			ElseIf Mid(str, i, 1) = "|" Then 
				result = result & "&#124;"
			ElseIf Mid(str, i, 1) = Chr(163) Then 
				result = result & "&#163;"
			ElseIf Mid(str, i, 1) = Chr(172) Then 
				result = result & "&#172;"
			Else
				result = result & Mid(str, i, 1)
			End If
		Next 
		ConvertToXML = result
	End Function
	Public Function StripToXML(ByVal str As String) As String
		Dim i As Integer
		Dim c As String
		Dim result As String
		
		c = str
		result = ""
		For i = 0 To Len(c) - 1
			' Asc of the remaining substring reads the character at i. Only tab and codes above 31
			' are kept, so CR and LF are removed.
			If Asc(c.Substring(i)) > 31 Or Asc(c.Substring(i)) = 9 Then
				result = result & c.Substring(i, 1)
			End If
		Next 
		
		StripToXML = result
	End Function
    ''' <summary>
    ''' Month numbers outside 1 to 12 give "". The short form uses four letters for September.
    ''' </summary>
    Public Function getMonth(ByVal month As Integer, Optional ByVal verbose As Boolean = True) As String
        getMonth = ""
        If verbose Then
            Select Case month
                Case 1
                    getMonth = "January"
                Case 2
                    getMonth = "February"
                Case 3
                    getMonth = "March"
                Case 4
                    getMonth = "April"
                Case 5
                    getMonth = "May"
                Case 6
                    getMonth = "June"
                Case 7
                    getMonth = "July"
                Case 8
                    getMonth = "August"
                Case 9
                    getMonth = "September"
                Case 10
                    getMonth = "October"
                Case 11
                    getMonth = "November"
                Case 12
                    getMonth = "December"
            End Select
        Else
            Select Case month
                Case 1
                    getMonth = "Jan"
                Case 2
                    getMonth = "Feb"
                Case 3
                    getMonth = "Mar"
                Case 4
                    getMonth = "Apr"
                Case 5
                    getMonth = "May"
                Case 6
                    getMonth = "Jun"
                Case 7
                    getMonth = "Jul"
                Case 8
                    getMonth = "Aug"
                Case 9
                    getMonth = "Sept"
                Case 10
                    getMonth = "Oct"
                Case 11
                    getMonth = "Nov"
                Case 12
                    getMonth = "Dec"
            End Select
        End If
    End Function
    Public Function getSuperFix(ByVal num As Integer) As String
        ' Ordinal suffix for day numbers: 11, 12 and 13 fall to "th", as does any number not
        ' listed.
        Select Case num
            Case 1, 21, 31
                getSuperFix = "st"
            Case 2, 22
                getSuperFix = "nd"
            Case 3, 23
                getSuperFix = "rd"
            Case Else
                getSuperFix = "th"
        End Select

    End Function
End Module
End Namespace
