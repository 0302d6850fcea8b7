Imports System.ComponentModel
Imports System.IO
Imports System.Security.Cryptography
Imports System.Windows

Public Class Application

    Public Shared hely As String = "https://frissites.example/alkalmazas/program"
    Public Shared programfájl As String = Process.GetCurrentProcess.MainModule.FileName
    Public Shared mappa As String = System.IO.Path.GetDirectoryName(programfájl)
    Public Shared program As String = System.IO.Path.GetFileNameWithoutExtension(programfájl)

    ''' <summary>
    ''' Accepts a path only if its full form starts with the application folder plus exactly one
    ''' trailing separator, so a sibling such as "C:\AppX" is not taken as inside "C:\App"; any path
    ''' error (for example invalid characters) returns False and the caller skips the entry.
    ''' </summary>
    Private Shared Function MappábanVan(útvonal As String) As Boolean
        Try
            Dim alap As String = Path.GetFullPath(mappa).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Return Path.GetFullPath(útvonal).StartsWith(alap, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Produces lowercase hex without dashes, the same format Frissít computes and the manifest's
    ''' MD5 attribute is compared against; an unreadable or missing file yields "", which never
    ''' equals a non-empty expected hash, so that file gets downloaded again.
    ''' </summary>
    Public Function FájlMD5(ByVal fájl As String) As String
        Try

            Using kód As MD5 = MD5.Create
                Using stream As Stream = File.OpenRead(fájl)

                    Return BitConverter.ToString(kód.ComputeHash(stream)).Replace("-", "").ToLowerInvariant

                End Using
            End Using

        Catch
            Return ""
        End Try
    End Function

    Protected Overrides Sub OnStartup(e As StartupEventArgs)
        MyBase.OnStartup(e)

        Try
            ' siker starts True, so an exception anywhere in the update step (for example an
            ' unreachable manifest) is swallowed below and the program is still launched.
            Dim siker As Boolean = True
            Try

                Dim helyfájl As String = System.IO.Path.Combine(Application.mappa, "hely.txt")
                ' The trimmed text of hely.txt is the parent location; "program" is appended,
                ' replacing the default.
                If IO.File.Exists(helyfájl) Then Application.hely = Path.Combine(IO.File.ReadAllText(helyfájl).Trim, "program")

                Dim programdok As XDocument = XDocument.Load(Path.Combine(Application.hely, "impera.xml"))
                Dim listázandó As New Dictionary(Of String, String)

                Dim architektúra As String = If(Environment.Is64BitProcess, ".x64", ".x86")
                Dim más_architektúra As String = If(Environment.Is64BitProcess, ".x86", ".x64")

                For Each fájl In programdok.Root.Elements("fájl")

                    ' Entries suffixed for the other architecture are skipped; a program
                    ' attribute, when present, limits the entry to executables whose name it
                    ' contains as a substring.
                    If Not fájl.@név.EndsWith(más_architektúra) AndAlso (fájl.@program Is Nothing OrElse fájl.@program.Contains(program)) Then

                        Dim fájlnév As String = Path.Combine(mappa, fájl.@név)
                        ' For example "lib.dll.x64" in a 64-bit process is checked locally as
                        ' "lib.dll", while the dictionary key keeps the suffix for the download.
                        If fájlnév.EndsWith(architektúra) Then fájlnév = fájlnév.Remove(fájlnév.Length - architektúra.Length)
                        If Not MappábanVan(fájlnév) Then Continue For

                        ' A file is listed when it is missing, has no MD5 attribute (then it is
                        ' always fetched) or its hash differs; a Nothing value tells Frissít to
                        ' skip verification.
                        If Not IO.File.Exists(fájlnév) OrElse fájl.@MD5 Is Nothing OrElse FájlMD5(fájlnév) <> fájl.@MD5 Then

                            listázandó(fájl.@név) = fájl.@MD5

                        End If
                    End If
                Next

                If listázandó.Count > 0 Then
                    Dim frissítésablak As New Frissítésablak
                    Me.MainWindow = frissítésablak

                    frissítésablak.Show()
                    ' Success only when every listed file was written.
                    siker = frissítésablak.Frissít(listázandó, architektúra) = listázandó.Count
                    frissítésablak.Close()

                    ' Deletions run only after an update pass, whether or not it fully succeeded.
                    For Each törölt In programdok.Root.Elements("törölt")
                        Dim töröltfájl As String = Path.Combine(mappa, törölt.@név)
                        If MappábanVan(töröltfájl) AndAlso File.Exists(töröltfájl) Then File.Delete(töröltfájl)

                    Next
                End If


            Catch ex As Exception

            End Try

            If siker Then
                ' Starts the file that has the executable's path but a .dll extension; a start
                ' failure raises the Win32Exception reported below.
                Process.Start(New ProcessStartInfo(System.IO.Path.ChangeExtension(programfájl, ".dll")) With {.UseShellExecute = False, .CreateNoWindow = True})
            Else
                MsgBox("Nem sikerült minden összetevőt frissíteni.")
            End If

        Catch ex As Win32Exception
            MsgBox(ex.Message & ": " & program & ".dll", , program)

        Finally
            ' Runs on every path, so this process always exits after launching or reporting.
            Application.Current.Shutdown()
        End Try

    End Sub

    Private Sub App_DispatcherUnhandledException(sender As Object, e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs)
        MsgBox(e.Exception.Message, , program)
        ' Marking it handled keeps the dispatcher running after the message box.
        e.Handled = True
    End Sub
End Class
