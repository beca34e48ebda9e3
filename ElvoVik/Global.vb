''' <summary>
''' Converts between byte arrays and uppercase hex strings and puts XML tags on separate lines,
''' alongside enums for events, states, communication errors, data set and storage states and user
''' levels; HexStringToByteArray reads back the two-digit pairs that ByteArrayToHexString writes.
''' </summary>
Public Module [Global]

   Friend Const NO_OF_REQ_PREAMBLES As String = "05"
   Friend Const UNIV_CMD_REV As String = "05"

   ''' <summary>
   ''' Only the first a_ByteArrayLength bytes are read, and each becomes exactly two digits, e.g. 10
   ''' gives "0A" and 255 gives "FF".
   ''' </summary>
   Friend Function ByteArrayToHexString(ByVal a_ByteArray() As Byte, ByVal a_ByteArrayLength As Integer) As String

      Dim oHexStr As String = ""

      For i As Integer = 0 To a_ByteArrayLength - 1
         If a_ByteArray(i) < 16 Then
            oHexStr = oHexStr & "0" & Hex(a_ByteArray(i))
         Else
            oHexStr = oHexStr & Hex(a_ByteArray(i))
         End If

      Next

      Return oHexStr

   End Function

   Friend Function HexStringToByteArray(ByVal a_HexStr As String) As Byte()

      ' Empty or odd-length input returns an empty array instead of a partial one.
      If a_HexStr.Length Mod 2 > 0 Or a_HexStr.Length = 0 Then
         Return New Byte() {}
      End If

      ' For "0A1B" the upper bound is 4 / 2 - 1 = 1, which gives two bytes.
      Dim oByteArray((a_HexStr.Length / 2) - 1) As Byte

      For i As Integer = 0 To a_HexStr.Length - 2 Step 2
         ' Because i is even, i / 2 is exact. At i = 2 the pair "1B" is parsed as 27 and stored in
         ' index 1.
         oByteArray(i / 2) = Val("&H" & a_HexStr.Substring(i, 2))
      Next

      Return oByteArray

   End Function

   Friend Function AddCrLf(ByVal a_XmlDoc As String) As String

      ' Only tags that directly touch get split; whitespace or text between tags leaves that spot
      ' unchanged.
      Return a_XmlDoc.Replace("><", ">" & vbCrLf & "<")

   End Function

#Region " Public Types "

   Public Enum TDtmEvents

      SetLanguage
      FdtStateChanged

   End Enum

   Public Enum TDtmState
      dsUndefined
      dsUp
      dsNewCreated
      dsExistingCreated
      dsNewEnabled
      dsRunning
      dsConfigured
      dsDestroyed
      dsZombie
      dsCommunicationSet
      dsGoingOnline
      dsOnline
      dsGoingOffline

   End Enum

   Public Enum TFdtCommunicationError
      abort
      busy
      invalidCommunicationReference
      noConnection
      noParallelServices
      noPendingRequest
      unknownError
      timeout
      dtmSpecific
   End Enum

   Public Enum TFdtDataSetStaate
      dss_default
      dss_validModified
      dss_invalidModified
      dss_allDataLoaded
   End Enum

   Public Enum TFdtStorageState
      fss_persistent
      fss_transient

   End Enum

   Public Enum TFdtUserlevel
      Observer
      [Operator]
      Maintenance
      PlanningEngineer
      Administrator
      OEM

   End Enum


#End Region

End Module
