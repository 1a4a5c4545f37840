' Keeps four 32-bit process counters in module-level fields shared by every routine here.
' ReadDongleData fills all four from dvdx_dong_offset at offsets 0, 4, 8 and 12, the same numbers
' DDValue holds. IncDongleValue and DecDongleValue re-read all four, change one in memory, then
' call WriteDongleData, and fail if either step fails. The two helpers pack and unpack a UInteger
' as four little-endian bytes at a byte offset.
Namespace ZALBEREX
Module modDDStats
	Public NumProcessesDone As Integer = 0
	Public NumProcessesFailed As Integer = 0
	Public NumProcessesAllowed As Integer = 0
	Public NumProcessesLeft As Integer = 0
	
	''' <summary>
	''' Each member's value is its counter's byte offset, four bytes apart, so one member can pick
	''' both a field and its position.
	''' </summary>
	Public Enum DDValue
		NPDOffset = 0
		NPFOffset = 4
		NPAOffset = 8
		NPLOffset = 12
	End Enum
	''' <summary>
	''' Writes low byte first, so &amp;H12345678 at offset 0 gives 78, 56, 34, 12. It returns False
	''' without writing when fewer than four bytes remain after offset, and zeroes the four bytes if
	''' an exception occurs.
	''' </summary>
	Public Function ULong2ByteArray(ByVal Val As UInteger, ByRef data() As Byte, Optional ByVal offset As Integer = 0) As Boolean
		If data.Length < (offset + 4) Then Return False
		
		Try
			data(offset + 0) = Val And &HFF&
			data(offset + 1) = (Val And &HFF00&) >> 8
			data(offset + 2) = (Val And &HFF0000) >> 16
			data(offset + 3) = (Val And &HFF000000) >> 24
		Catch ex As Exception
			data(offset + 0) = 0
			data(offset + 1) = 0
			data(offset + 2) = 0
			data(offset + 3) = 0
			Return False
		End Try
		Return True
	End Function
	''' <summary>
	''' Each byte is widened to UInteger before shifting, because a Byte shift in VB uses only the
	''' low three bits of the count. Bytes 78, 56, 34, 12 rebuild &amp;H12345678, and Val is left
	''' unchanged when the array is too short.
	''' </summary>
	Public Function ByteArray2ULong(ByRef Val As UInteger, ByRef data() As Byte, Optional ByVal offset As Integer = 0) As Boolean
		If data.Length < (offset + 4) Then Return False
		
		Try
			Dim Result As UInteger = 0
			Dim x As UInteger = 0
			
			x = data(offset + 0)
			Result = Result Or x
			
			x = data(offset + 1)
			Result = Result Or (x << 8)
			
			x = data(offset + 2)
			Result = Result Or (x << 16)
			
			x = data(offset + 3)
			Result = Result Or (x << 24)
			
			Val = Result
			
			Return True
			
		Catch ex As Exception
			Return False
		End Try
	End Function
	''' <summary>
	''' All four reads run even after one fails. A -2 or -3 from any of them makes the result False,
	''' and that value is still stored in its field.
	''' </summary>
	Public Function ReadDongleData() As Boolean
		Dim bSuccess As Boolean = True
		NumProcessesDone = dvdx_dong_offset(0)
		If NumProcessesDone = -2 Or NumProcessesDone = -3 Then
			bSuccess = False
		End If
		NumProcessesFailed = dvdx_dong_offset(4)
		If NumProcessesFailed = -2 Or NumProcessesFailed = -3 Then
			bSuccess = False
		End If
		NumProcessesAllowed = dvdx_dong_offset(8)
		If NumProcessesAllowed = -2 Or NumProcessesAllowed = -3 Then
			bSuccess = False
		End If
		NumProcessesLeft = dvdx_dong_offset(12)
		If NumProcessesLeft = -2 Or NumProcessesLeft = -3 Then
			bSuccess = False
		End If
		Return bSuccess
	End Function
	Public Function WriteDongleData() As Boolean
		Return False
	End Function
	Public Function IncDongleValue(ByVal value As DDValue) As Boolean
		If ReadDongleData = False Then
			Return False
		End If
		' A DDValue outside the four members changes no counter but still reaches the write step.
		Select Case value
			Case DDValue.NPDOffset
				NumProcessesDone = NumProcessesDone + 1
			Case DDValue.NPFOffset
				NumProcessesFailed = NumProcessesFailed + 1
			Case DDValue.NPAOffset
				NumProcessesAllowed = NumProcessesAllowed + 1
			Case DDValue.NPLOffset
				NumProcessesLeft = NumProcessesLeft + 1
		End Select
		If WriteDongleData = False Then
			Return False
		End If
		Return True
	End Function
	Public Function DecDongleValue(ByVal value As DDValue) As Boolean
		If ReadDongleData = False Then
			Return False
		End If
		Select Case value
			Case DDValue.NPDOffset
				NumProcessesDone = NumProcessesDone - 1
			Case DDValue.NPFOffset
				NumProcessesFailed = NumProcessesFailed - 1
			Case DDValue.NPAOffset
				NumProcessesAllowed = NumProcessesAllowed - 1
			Case DDValue.NPLOffset
				NumProcessesLeft = NumProcessesLeft - 1
		End Select
		If WriteDongleData = False Then
			Return False
		End If
		Return True
	End Function
End Module
End Namespace
