' Converts one image file to another format in a single run driven by command-line arguments, then
' ends the program without showing the form. Form1_Load splits a comma-separated argument string
' into source path, target path, format code and a fourth value. That fourth value is either "1",
' which deletes the source, or an existing .ini file used as a progress flag. PutIni writes that
' flag through the Win32 profile API: Env/System becomes 1 before conversion and 2 after it. A
' first argument of LocalApplicationData instead records that folder's path into the named .ini
' file.
Imports System.IO

Public Class Form1
    Private Declare Function WritePrivateProfileString Lib "KERNEL32.DLL" Alias "WritePrivateProfileStringA" (ByVal lpAppName As String, _
ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    Private Declare Function GetPrivateProfileString Lib "KERNEL32.DLL" Alias _
                  "GetPrivateProfileStringA" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
  
    Public Sub PutIni(ByVal ApName As String, ByVal KeyName As String, _
                      ByVal Param As String, ByVal Filename As String)
 
        Call WritePrivateProfileString(ApName, KeyName, Param, Filename)

    End Sub
    Public Function GetIni(ByVal ApName As String, ByVal KeyName As String, ByVal Defaults As String, ByVal Filename As String) As String
        Dim buffer As String

        ' The API copies at most nSize characters plus a terminating null, so the result is cut at
        ' the first Chr(0); a missing key yields Defaults instead.
        buffer = Space(255)
        Call GetPrivateProfileString(ApName, KeyName, Defaults, buffer, Len(buffer), Filename)
        GetIni = Microsoft.VisualBasic.Left(buffer, InStr(buffer, Chr(0)) - 1)
    End Function
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strOtherTempPath As String
        Dim cp As Bitmap
        '引数を取得する
        strOtherTempPath = Command()
        ''""がある場合を考慮
        strOtherTempPath = Replace(strOtherTempPath, """", Nothing)
        If strOtherTempPath = "" Then
            End
        End If
        Dim [ParamArray]() As String
        ' Example: "a.png,b.jpg,1,C:\s.ini" gives four elements, while a path without commas
        ' becomes one element, so a source path containing a comma is split apart.
        If InStr(strOtherTempPath, ",") > 0 Then
            [ParamArray] = Split(strOtherTempPath, ",")
        Else
            ReDim [ParamArray](0)
            [ParamArray](0) = strOtherTempPath
        End If

        If [ParamArray].Length >= 2 And [ParamArray](0) = "LocalApplicationData" Then
            LocalApplicationData_Get([ParamArray](1))
            Exit Sub
        End If

        If [ParamArray].Length >= 4 Then
            ' The in-progress flag is written only when the file already exists and its name ends
            ' in lowercase .ini, since Like compares case-sensitively here.
            If Dir([ParamArray](3)) <> "" And [ParamArray](3) Like "*.ini" Then

                PutIni("Env", "System", "1", [ParamArray](3))
            End If
        End If

        Dim strHenkan As String
        Dim strSave As String
        Dim Save_mode As Integer

        strHenkan = [ParamArray](0)


        If [ParamArray].Length >= 2 Then
            strSave = [ParamArray](1)
        Else
            ' Single-argument mode lowercases only for the extension test, so ".JPG" matches while
            ' the original casing is still used to open the file.
            strSave = LCase(strOtherTempPath)

            If strSave Like "*.jpg" Or strSave Like "*.gif" Or strSave Like "*.png" Or strSave Like "*.wmf" Or strSave Like "*.jpeg" Then

                If File.Exists(strOtherTempPath) Then
                    strHenkan = strOtherTempPath
                    strSave = Dir(strOtherTempPath)

                    ' Example: C:\pics\Photo.JPG gives Dir "Photo.JPG", cut at the last dot to
                    ' "Photo", so the target is Photo.bmp on the desktop.
                    strSave = Microsoft.VisualBasic.Left(strSave, InStrRev(strSave, ".") - 1) & ".bmp"
                    strSave = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory) & Path.DirectorySeparatorChar & strSave
                Else
                    End
                End If

            ElseIf strSave Like "*.bmp" Then
                If File.Exists(strOtherTempPath) Then
                    strHenkan = strOtherTempPath
                    strSave = Dir(strOtherTempPath)
                    strSave = Microsoft.VisualBasic.Left(strSave, InStrRev(strSave, ".") - 1) & ".jpg"
                    strSave = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory) & Path.DirectorySeparatorChar & strSave
                    ' ReDim without Preserve clears the array, but strHenkan already holds the
                    ' source. Length 3 selects code 1 (JPEG) below and skips the deletion and flag
                    ' step.
                    ReDim [ParamArray](2)
                    [ParamArray](2) = 1
                Else
                    End
                End If
            Else
                End
            End If

        End If

        cp = New Bitmap(strHenkan)
        If [ParamArray].Length >= 3 Then
            If IsNumeric([ParamArray](2)) Then
                ' Codes 1 to 6 pick JPEG, GIF, PNG, icon, TIFF and BMP. Code 0, any other number,
                ' or a non-numeric or absent code leaves Save_mode at 0, so the BMP save below
                ' runs.
                Select Case [ParamArray](2)
                    Case 0
                    Case 1
                        cp.Save(strSave, System.Drawing.Imaging.ImageFormat.Jpeg)
                        Save_mode = 1
                    Case 2
                        cp.Save(strSave, System.Drawing.Imaging.ImageFormat.Gif)
                        Save_mode = 1
                    Case 3
                        cp.Save(strSave, System.Drawing.Imaging.ImageFormat.Png)
                        Save_mode = 1
                    Case 4
                        ' GDI+ has no icon encoder, so an Icon made from the bitmap writes the file.
                        Using ico As New FileStream(strSave, FileMode.Create)
                            Icon.FromHandle(cp.GetHicon()).Save(ico)
                        End Using
                        Save_mode = 1
                    Case 5
                        cp.Save(strSave, System.Drawing.Imaging.ImageFormat.Tiff)
                        Save_mode = 1
                    Case 6
                        cp.Save(strSave, System.Drawing.Imaging.ImageFormat.Bmp)
                        Save_mode = 1

                End Select

            End If
        End If
        If Save_mode = 0 Then
            cp.Save(strSave, System.Drawing.Imaging.ImageFormat.Bmp)
        End If
        ' Disposing releases the bitmap's hold on the source file before Kill may delete it.
        cp.Dispose()
        cp = Nothing

        If [ParamArray].Length >= 4 Then
            If [ParamArray](3) = "1" Then
                ' The completion flag 2 is written only after a save that raised no exception; a
                ' failure leaves the flag at 1.
                Kill(strHenkan)
            ElseIf Dir([ParamArray](3)) <> "" And [ParamArray](3) Like "*.ini" Then
                PutIni("Env", "System", "2", [ParamArray](3))
            End If
        End If
        End
    End Sub
    Private Sub LocalApplicationData_Get(ByVal iniFileName As String)
        Dim rtnstr As String
        If iniFileName = "" Then
            End
        Else
            ' A missing .ini gets System=3, which the profile API writes by creating the file, and
            ' the run ends without recording the path.
            If Dir(iniFileName) = "" Then
                Call WritePrivateProfileString("Env", "System", "3", iniFileName)
                End
            End If
        End If
        ' Writing 1, then the path, then 2 means a reader that sees 2 can rely on the path entry
        ' being present.
        PutIni("Env", "System", "1", iniFileName)
        rtnstr = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        PutIni("Env", "LocalApplicationData", rtnstr, iniFileName)
        PutIni("Env", "System", "2", iniFileName)
        End
    End Sub

End Class
