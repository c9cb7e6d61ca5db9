' Helpers for placeholders delimited by marker strings, such as %name% or <name>.
' sGetNamedSubString pulls successive names out of a text using a position the caller holds, and
' sReplaceNamedSubString substitutes every placeholder with a given name. An empty second marker
' means the first one also closes the placeholder.
Imports System.Drawing
Friend Module StringFunctions


#Region "STRING-HANDLER"


   ''' <summary>
   ''' Returns the text between the next opening marker and the closing marker after it, and moves
   ''' nStart past the closing marker so repeated calls walk the string. For a&lt;x&gt;b&lt;y&gt;
   ''' with &lt; and &gt;, calls return x (nStart 4), then y (nStart 8), then an empty string with
   ''' nStart reset to 0.
   ''' </summary>
   Function sGetNamedSubString(ByRef nStart As Integer, ByVal sSource As String, ByVal sMarkerChar1 As String, Optional ByVal sMarkerChar2 As String = "") As String
      Dim result As String = ""
      If (sMarkerChar2 = "") Then
         sMarkerChar2 = sMarkerChar1
      End If
      Dim nStartIndex As Integer
      Dim nEndIndex As Integer
      Try
         nStartIndex = sSource.IndexOf(sMarkerChar1, nStart)
         If nStartIndex >= 0 Then
            nEndIndex = sSource.IndexOf(sMarkerChar2, nStartIndex + 1)
            If nEndIndex = -1 Then
               nEndIndex = sSource.Length - 1
            End If
            nStart = nEndIndex + 1
         Else
            nStart = 0
         End If
         If nStartIndex >= 0 And nEndIndex >= 0 Then
            result = sSource.Substring(nStartIndex + 1, nEndIndex - nStartIndex - 1)
         End If
      Catch ex As Exception

      End Try
      Return result
   End Function
   '----------------------------------------------------------------------------
   'Returns replaced string
   '----------------------------------------------------------------------------
   Function sReplaceNamedSubString(ByVal sSource As String, ByVal sReplName As String, ByVal sNewString As String, ByVal sMarkerChar1 As String, Optional ByVal sMarkerChar2 As String = "") As String
      Dim result As String = sSource
      Dim sNamedString As String
      Dim nStartIndex, nEndIndex As Integer
      Dim sMarker2 As String

      If (sMarkerChar2 = "") Then
         sMarker2 = sMarkerChar1
      Else
         sMarker2 = sMarkerChar2
      End If

      nStartIndex = result.IndexOf(sMarkerChar1)
      If nStartIndex >= 0 Then
         nEndIndex = result.IndexOf(sMarker2, nStartIndex + 1)
      End If
      While (nStartIndex >= 0 And nEndIndex >= 0)
         sNamedString = result.Substring(nStartIndex + 1, nEndIndex - nStartIndex - 1)
         If sNamedString = sReplName Then
            result = result.Substring(0, nStartIndex) + sNewString + result.Substring(nEndIndex + 1)
            nStartIndex = 0
            nEndIndex = 0
         End If
         nStartIndex = result.IndexOf(sMarkerChar1, nEndIndex)
         If nStartIndex >= 0 Then
            nEndIndex = result.IndexOf(sMarker2, nStartIndex + 1)
         End If
      End While
      Return result
   End Function
#End Region
End Module
