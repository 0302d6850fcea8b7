Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Windows

Public NotInheritable Class Frissítésablak

    ''' <summary>
    ''' Invoking an empty action at Background priority waits until higher-priority dispatcher work
    ''' such as rendering is done, so the label update appears while downloads block the UI thread.
    ''' </summary>
    Public Sub DoEvents()
        Application.Current.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, New Action(Sub()
                                                                                                                 End Sub))
    End Sub

    Private Shared Function MappábanVan(útvonal As String) As Boolean
        Try
            Dim alap As String = Path.GetFullPath(Application.mappa).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Return Path.GetFullPath(útvonal).StartsWith(alap, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns how many files were downloaded, verified and written; keys carry the architecture
    ''' suffix, values are expected hashes or Nothing.
    ''' </summary>
    Public Function Frissít(lista As Dictionary(Of String, String), architektúra As String) As Byte
        Dim webkliens As New WebClient
        ' The thread only sleeps one second; the Join at the end keeps the window open at least
        ' that long.
        Dim kiírás As New Thread(AddressOf Me.Várakozás)
        Dim darab As Byte = 0

        Dim forrásfájl As String
        Dim célfájl As String

        Dim saját_fájl As String = IO.Path.GetFileName(Application.programfájl)

        kiírás.Start()

        For Each fájl As String In lista.Keys
            Dim várt As String = lista(fájl)
            forrásfájl = Path.Combine(Application.hely, fájl)
            ' The suffix is removed only after the source path is built, so the server name keeps
            ' it.
            If fájl.EndsWith(architektúra) Then fájl = fájl.Remove(fájl.Length - architektúra.Length)
            célfájl = Path.Combine(Application.mappa, fájl)
            ' The running executable is written as "<name>.új" instead of being overwritten.
            If fájl = saját_fájl Then célfájl &= ".új"
            If Not MappábanVan(célfájl) Then Continue For

            Me.címke.Text = fájl
            DoEvents()
            Try
                Dim adat As Byte() = webkliens.DownloadData(forrásfájl)
                Using kód As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create
                    ' On a hash mismatch nothing is written or counted for that file.
                    If várt IsNot Nothing AndAlso BitConverter.ToString(kód.ComputeHash(adat)).Replace("-", "").ToLowerInvariant <> várt Then Continue For
                End Using
                File.WriteAllBytes(célfájl, adat)
                darab += 1
            Catch ex As Exception

            End Try
        Next

        webkliens.Dispose()
        kiírás.Join()
        Return darab
    End Function

    Public Sub Várakozás()
        Thread.Sleep(1000)
    End Sub

End Class
