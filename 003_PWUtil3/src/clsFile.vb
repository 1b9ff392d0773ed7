' Path and file-name helpers built on VB string functions. StripPath and GetPath find the last
' separator in the same way, so joining their results gives back the input.
Imports System.IO


Public Module clsFile


    Public Function FileExist(ByVal srcfile As String) As Boolean

        Dim fi As FileInfo
        Try
            ' FileInfo's constructor throws on a malformed path, and the Catch turns that into
            ' False. Exists is also False when the path names a directory.
            fi = New FileInfo(srcfile)
            Return fi.Exists
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function GetExtension(ByVal File As String) As String

        Dim WorkPos As Short

        'Strip Directory Information
        File = StripPath(File)

        'Find the first '.'
        WorkPos = InStr(File, ".")

        If WorkPos > 0 Then
            GetExtension = Trim(UCase(Mid(File, WorkPos + 1)))
        Else
            GetExtension = ("")
        End If
    End Function

    Public Function StripPath(ByVal File As String) As String
        Dim Count As Short
        Dim LastPos As Short

        Count = 0
        LastPos = 0

        'Count all '\'
        Count = InStr(File, "\")
        ' Forward slashes are scanned only when no backslash occurs, so "a/b\c.txt" splits after
        ' the backslash.
        If Count > 0 Then
            While Count <> 0
                LastPos = Count
                Count = InStr(LastPos + 1, File, "\")
            End While
        Else
            Count = InStr(File, "/")
            While Count <> 0
                LastPos = Count
                Count = InStr(LastPos + 1, File, "/")
            End While
        End If


        'The right part is the file name
        StripPath = Microsoft.VisualBasic.Right(File, Len(File) - LastPos)
    End Function

    Public Function AddDirSep(ByVal strPathName As String) As String
        ' Trim the pathname
        strPathName = RTrim(strPathName)

        ' An empty or blank input becomes a lone "\".
        If Right(strPathName, Len("/")) <> "/" _
        AndAlso Right(strPathName, Len("\")) <> "\" Then
            strPathName = strPathName & "\"
        End If

        AddDirSep = strPathName
    End Function

    Public Function GetPath(ByVal File As String) As String

        Dim Count As Short
        Dim LastPos As Short

        Count = 0
        LastPos = 0

        'Count all '\'
        Count = InStr(File, "\")

        If Count > 0 Then
            While Count <> 0
                LastPos = Count
                Count = InStr(LastPos + 1, File, "\")
            End While
        Else
            Count = InStr(File, "/")
            While Count <> 0
                LastPos = Count
                Count = InStr(LastPos + 1, File, "/")
            End While
        End If


        'The left part is the path

        GetPath = Microsoft.VisualBasic.Left(File, LastPos)

    End Function


End Module
