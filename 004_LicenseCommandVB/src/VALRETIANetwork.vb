Imports System.IO
Imports System.Runtime.InteropServices

Friend Class VALRETIANetwork
	' WinAPI..
       <DllImport("mpr.dll", EntryPoint:="WNetGetConnectionA", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
       Public Shared Function WNetGetConnection(
            <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpszLocalName As String,
            <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpszRemoteName As String,
            ByRef cbRemoteName As Integer) As Integer
       End Function

       ''' <summary>
       ''' UNC paths are tested first, because DriveInfo accepts only a drive letter or a path
       ''' rooted at one.
       ''' </summary>
       Public Shared Function IsNetworkPath(pathIn As String) As Boolean
		Dim result As Boolean
		If pathIn.StartsWith("\\") Then
			result = True
		Else
			Dim curDrv As DriveInfo = New DriveInfo(pathIn)
			result = curDrv.DriveType = DriveType.Network
		End If
		Return result
	End Function

       ''' <summary>
       ''' Replaces a mapped drive letter with its network share; UNC paths and non-network drives
       ''' come back unchanged.
       ''' </summary>
       Public Shared Function GetUNCPath(pathIn As String) As String
           Dim ReturnValue As String
           Dim di As New DirectoryInfo(pathIn),                    ' New Wrapper
               root As String = di.Root.FullName.TrimEnd("\"c)     ' Base : Letter: od. Netw.freigab.

           If Not root.StartsWith("\\") Then                       ' is not network share ? Try to resolve
               Dim drive As New System.IO.DriveInfo(pathIn)        ' Create new Structure drive
               If drive.DriveType = DriveType.Network Then         ' mapped network drive
                   ' The API fills this buffer in place, and its length is passed as the
                   ' capacity.
                   Dim sb As String = Space(160)                   ' buffer for the remote name
                   ' The API takes the drive as "Z:", without the trailing backslash that Name
                   ' carries.
                   Dim s As String = drive.Name.Substring(0, 2),   ' Base : from System.IO.Drive.Name Z:\ 
                       Ret As Integer                              ' Reply : if success return 0
                   ' Lookup Code:
                   Ret = WNetGetConnection(s, sb, sb.Length)       ' Lookup for current drivename
                   If Ret = 0 Then                                 ' ok found
                       ' Trim drops the unused space padding; the character removed next is the
                       ' terminator the API writes after the name.
                       root = sb.Trim                              '   Replace with correct share
                       root = root.Remove(root.Length - 1, 1)      '   remove last character
                   Else                                            ' not found
                       root = di.Root.FullName                     '   keep the drive root with its backslash
                   End If
                   ReturnValue = Recombine(root, di)               ' yes, then recombine
               Else                                                ' No Unknown USB Drive etc..
                   ReturnValue = pathIn                            '   give back original
               End If
           Else                                                    ' already UNC
               ReturnValue = pathIn                                ' give back original
           End If
           Return ReturnValue
       End Function

       ''' <summary>
       ''' Rebuilds the path of d under a new root. Example: root "\\srv\share" and d "Z:\a\b" give
       ''' "\\srv\share\a\b".
       ''' </summary>
       Private Shared Function Recombine(root As String, d As DirectoryInfo) As String
           Dim ptr As New Stack                                    ' directory names, innermost first
           ' The drive root has no parent, so it is never pushed; root takes its place.
           Do While d.Parent IsNot Nothing                         ' until the path is in pieces
               ptr.Push(d.Name)                                    '   push the Directoryname on Stack
               d = d.Parent                                        '   move to the parent directory
           Loop
           ' The stack yields the outermost name first, so combining keeps the original order.
           Do While ptr.Count > 0                                  ' unpacks the stack
               Try
                   root = Path.Combine(root, CStr(ptr.Pop))        '   rebuild path with new root
               Catch ex As Exception
               End Try
           Loop                                                    ' until Stack is empty
           Return root
       End Function

   End Class
