Imports System.IO
Imports System.Net
Imports System.Text.Json
Imports Ionic.Zip

Partial Module Cross_platform
#Region "Public Variables"
#End Region

#Region "Objects"
#End Region

#Region "Methods"
#Region "Private"
    ''' <summary>
    ''' Очистка папок Operup, Update и cache от устаревших обновлений.
    ''' </summary>
    Private Sub ClearOperUpdCache()
        If Not String.IsNullOrWhiteSpace(_Settings.PathToOperup) AndAlso Directory.Exists(_Settings.PathToOperup) Then
            Try
                For Each fi As FileInfo In New DirectoryInfo(_Settings.PathToOperup).GetFiles()
                    Try
                        ' A failure to clear the attribute is ignored and left to Delete below.
                        File.SetAttributes(fi.FullName, FileAttributes.Normal)
                    Catch ex As Exception
                    End Try
                    ' An exception here ends the loop, leaves the remaining files in place and
                    ' goes to the catch.
                    fi.Delete()
                Next
                ' This is logged whenever the loop finishes, even if the folder was already empty.
                Program.AddToLog("Папка Operup очищена от старых томов оперативных обновлений.", True, True, True)
            Catch ex As Exception
                Program.AddToLog("ВНИМАНИЕ! Не удалось удалить старые оперативные обновления в папке Operup. " & ex.Message, True, True, True)
            End Try
            Try
                For Each dir As String In Directory.GetDirectories(_Settings.PathToOperup)
                    Directory.Delete(dir, True)
                Next
            Catch ex As Exception
                Program.AddToLog("ВНИМАНИЕ! Не удалось удалить вложенные папки в папке Operup. " & ex.Message, True, True, True)
            End Try
        End If

        If Not String.IsNullOrWhiteSpace(_Settings.PathToUpdate) AndAlso Directory.Exists(_Settings.PathToUpdate) Then
            Try
                Dim nf As Integer = 0
                ' Only *.UPO packages are removed; other files in Update stay.
                For Each fi As FileInfo In New DirectoryInfo(_Settings.PathToUpdate).GetFiles("*.UPO")
                    Try
                        File.SetAttributes(fi.FullName, FileAttributes.Normal)
                    Catch ex As Exception
                    End Try
                    fi.Delete()
                    nf += 1
                Next
                If nf > 0 Then Program.AddToLog($"Папка Update очищена от пакетов оперативных обновлений, удалено файлов: {nf}.", True, True, True)
            Catch ex As Exception
                Program.AddToLog("ВНИМАНИЕ! Не удалось удалить пакеты оперативных обновлений в папке Update. " & ex.Message, True, True, True)
            End Try
        End If

        If Not String.IsNullOrWhiteSpace(_Settings.PathToPK) Then
            Dim PathToCacheFolder As String = Path.Combine(_Settings.PathToPK, "cache")
            If Directory.Exists(PathToCacheFolder) Then
                Try
                    ' Only files are removed from cache and its subfolders are kept, unlike
                    ' mcache.
                    For Each fi As FileInfo In New DirectoryInfo(PathToCacheFolder).GetFiles()
                        Try
                            File.SetAttributes(fi.FullName, FileAttributes.Normal)
                        Catch ex As Exception
                        End Try
                        fi.Delete()
                    Next
                    Program.AddToLog("Очищена папка cache.", True, True, True)
                Catch ex As Exception
                    Program.AddToLog("ВНИМАНИЕ! Не удалось очистить папку cache. " & ex.Message, True, True, True)
                End Try
            End If
            Dim PathToMCacheFolder As String = Path.Combine(_Settings.PathToPK, "mcache")
            If Directory.Exists(PathToMCacheFolder) Then
                Try
                    For Each fi As FileInfo In New DirectoryInfo(PathToMCacheFolder).GetFiles()
                        Try
                            File.SetAttributes(fi.FullName, FileAttributes.Normal)
                        Catch ex As Exception
                        End Try
                        fi.Delete()
                    Next
                    For Each dir As String In Directory.GetDirectories(PathToMCacheFolder)
                        Directory.Delete(dir, True)
                    Next
                    Program.AddToLog("Очищена папка mcache.", True, True, True)
                Catch ex As Exception
                    Program.AddToLog("ВНИМАНИЕ! Не удалось очистить папку mcache. " & ex.Message, True, True, True)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Удаление лишних файлов из папки с БД.
    ''' </summary>
    ''' <param name="delLst">Список файлов на удаление.</param>
    Private Sub DelOldBase(ByVal delLst As List(Of String))
        For Each bf As String In delLst
            Try
                ' Each file is handled on its own: a failure is logged and the next file is still
                ' tried.
                File.SetAttributes(bf, FileAttributes.Normal)
            Catch ex As Exception
            End Try
            Try
                File.Delete(bf)
                Program.AddToLog($"Удален лишний файл из папки с БД: {New FileInfo(bf).Name}.", True, True, True)
            Catch ex As Exception
                Program.AddToLog($"ВНИМАНИЕ! Не удалось удалить лишний файл из папки с БД: {New FileInfo(bf).Name}. {ex.Message}", True, True, True)
            End Try
        Next
    End Sub

#End Region

#Region "Public"
    ''' <summary>
    ''' Отработка задачи замены рег. файла.
    ''' </summary>
    Private Sub ToDoUpdReg()
        Dim ToDoId As String = ""
        Try
            Using WebClient As New WebClient
                WebClient.Proxy = _proxy
                WebClient.Encoding = System.Text.Encoding.UTF8
                ToDoId = WebClient.DownloadString(New Uri($"{_Settings.URL}/Client/CheckToDoReg?id={_Settings.RegNumber}&updN={_updNumber}"))
            End Using
        Catch ex As Exception
            Program.AddToLog("ВНИМАНИЕ! Не удалось проверить необходимость обновления рег. файла. " & ex.Message, True, True, True)
            ' No task id is known at this point, so nothing can be reported back to the server.
            Exit Sub
        End Try

        ' An empty reply means there is no replacement task for this client.
        If Not String.IsNullOrWhiteSpace(ToDoId) Then
            Dim regFile As Byte() = Nothing
            Dim regFileName As String = ""

            Try
                If String.IsNullOrWhiteSpace(_Settings.PathToPK) Then Throw New Exception("Не указан путь к ПК.")
                Using WebClient As New WebClient
                    WebClient.Proxy = _proxy
                    WebClient.Encoding = System.Text.Encoding.UTF8
                    ' Nothing on disk changes until the file has been downloaded, is non-empty and
                    ' has a name. A failed download therefore leaves the old registration files in
                    ' place.
                    regFile = WebClient.DownloadData(New Uri($"{_Settings.URL}/Client/DownloadToDoReg?id={ToDoId}"))
                    If regFile.Length <= 0 Then Throw New Exception("При скачивании файла получен пустой массив байт.")
                    If String.IsNullOrWhiteSpace(WebClient.ResponseHeaders("Content-Disposition")) Then
                        Program.AddToLog("Получен пустой заголовок Content-Disposition.", True, True, True)
                        regFileName = _Settings.RegNumber
                    Else
                        regFileName = GetAttachFileName(WebClient.ResponseHeaders("Content-Disposition"))
                        ' Only the last path segment of the header name is kept, so any folder
                        ' parts are dropped.
                        If Not String.IsNullOrWhiteSpace(regFileName) Then regFileName = Path.GetFileName(regFileName.Trim)
                        If String.IsNullOrWhiteSpace(regFileName) OrElse regFileName = "." OrElse regFileName = ".." Then
                            Program.AddToLog($"Не удалось извлечь имя файла из заголовка Content-Disposition: {WebClient.ResponseHeaders("Content-Disposition")}.", True, True, True)
                            regFileName = _Settings.RegNumber
                        End If
                    End If
                End Using

                ' This is reached only once the new file is already held in memory.
                Program.CyledexStop_withTryCatch()

                ' Удаляем старые рег. файлы
                Try
                    ' Only .reg files directly in PathToPK are removed. A file that cannot be
                    ' deleted is logged, the rest are still processed, and the new file is written
                    ' regardless.
                    For Each oldRegFile As String In Directory.GetFiles(_Settings.PathToPK, "*.reg", SearchOption.TopDirectoryOnly)
                        Try
                            File.SetAttributes(oldRegFile, FileAttributes.Normal)
                        Catch ex As Exception
                        End Try
                        Try
                            File.Delete(oldRegFile)
                        Catch ex As Exception
                            Program.AddToLog($"ВНИМАНИЕ! Не удалось удалить старый рег. файл: {oldRegFile}. {ex.Message}", True, True, True)
                        End Try
                    Next
                Catch ex As Exception
                    Program.AddToLog("ВНИМАНИЕ! Попытка удалить старый рег. файл завершилась неудачно. " & ex.Message, True, True, True)
                End Try

                ' Сохраняем новый рег. файл
                File.WriteAllBytes(Path.Combine(_Settings.PathToPK, regFileName & ".reg"), regFile)

            Catch ex As Exception
                Program.AddToLog("Внимание! Не удалось заменить рег. файл. " & ex.Message, True, True, True)
                ' Any failure in this block, including the write, is reported through
                ' FailToDo_Try, and the task is not closed.
                FailToDo_Try(ToDoId, ex.Message)
                Exit Sub
            End Try

            Program.AddToLog("Обновлён регистрационный файл.", True, True, True)
            ' Закрываем задачу на замену рег. файла
            Try
                Using WebClient As New WebClient
                    WebClient.Proxy = _proxy
                    WebClient.Encoding = System.Text.Encoding.UTF8
                    ' The task is closed only after the new file has been written. If closing
                    ' fails it is only logged, and the new file stays.
                    WebClient.DownloadString(New Uri($"{_Settings.URL}/Client/CloseToDo?id={ToDoId}"))
                End Using
            Catch ex As Exception
                Program.AddToLog("Внимание! Не удалось закрыть задачу замены рег. файла. " & ex.Message, True, True, True)
            End Try
        End If
    End Sub

    Private Function IsFileInComplect(ByVal toms As List(Of DatabaseVolume), ByVal fileNameUpper As String) As Boolean
        For Each t As DatabaseVolume In toms
            ' FileName is upper-cased but the argument is not, so callers pass an already
            ' upper-cased name. An empty list gives False.
            If t.FileName.ToUpper = fileNameUpper Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Проверка на зацикливание.
    ''' </summary>
    Friend Sub LoopProtection()
        ' Any other stored date, past or future, counts as a new day and resets the counter.
        If Not _Settings.UseDate.Date = Date.Now.Date Then
            _Settings.UseDate = Date.Now.Date
            _Settings.UseCount = 0
        End If
        ' Runs 1 to 100 of a day pass; the 101st throws before the counter is raised.
        If _Settings.UseCount >= 100 Then Throw New OperationCanceledException("Превышено максимально допустимое количество (100) запусков утилиты в день.")
        _Settings.UseCount += 1
        ' The counter is saved before the run does any work, so a run that later fails still
        ' counts. IniUpdate only rewrites keys already in the file, active or commented out, so if
        ' useDate or useCount is absent nothing is stored.
        IniUpdate(_pathSrvData, New Dictionary(Of String, String) From {{"useDate", CStr(_Settings.UseDate)}, {"useCount", CStr(_Settings.UseCount)}})
    End Sub

    ''' <summary>
    ''' Изменение значения параметра в конфигурационном файле ini.
    ''' </summary>
    ''' <param name="pathToFile">Путь к файлу.</param>
    ''' <param name="paramName">Название параметра.</param>
    ''' <param name="paramValue">Новое значение.</param>
    Friend Sub IniAdd(ByVal pathToFile As String, ByVal paramName As String, ByVal paramValue As String, Optional ByVal description As String = "")
        Dim paramUpper As String = paramName.ToUpper
        Try
            With New FileInfo(pathToFile)
                ' Clearing read-only lets the append below succeed. A failure here is ignored and
                ' surfaces from the write instead.
                .Attributes = FileAttributes.Normal
            End With
        Catch ex As Exception
        End Try
        Try
            For Each line As String In File.ReadLines(pathToFile)
                ' This is a case-insensitive test of the key before "=" on the line. An existing
                ' "portal = x" does not count as "port". A commented-out "#port" does not count,
                ' because it starts with "#".
                If line.Split("="c)(0).Trim.ToUpper = paramUpper Then Exit Sub
            Next
            Using sw As New StreamWriter(pathToFile, True, System.Text.Encoding.UTF8)
                sw.WriteLine()
                If Not String.IsNullOrWhiteSpace(description) Then sw.WriteLine("# " & description)
                sw.WriteLine($"{paramName} = {paramValue}")
            End Using
        Catch ex As Exception
            ' Every failure, including a missing file, reaches callers as
            ' OperationCanceledException.
            Throw New OperationCanceledException($"Внимание! При изменении конфигурационного файла произошла ошибка. {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Обновление INI-файла, параметры указаны с разделами.
    ''' </summary>
    ''' <param name="pathToFile">Полный путь к файлу.</param>
    ''' <param name="iniValues">Список пар [раздел, параметр, значение].</param>
    Friend Sub IniUpdateSections(ByVal pathToFile As String, ByRef iniValues As List(Of IniValue))
        Dim strings As String() = File.ReadAllLines(pathToFile, System.Text.Encoding.Default)
        Dim flagUpd As Boolean = False
        For Each iv As IniValue In iniValues
            ' Active lines are searched first, so an active entry wins over a commented-out copy
            ' of the same key.
            Dim index As Integer = GetIniIndexInSection(strings, iv.Section, iv.Key, False)
            ' Если не нашли стоку в неактивном состоянии, ищем ещё раз в активном (подразумевается, что ключ отсутствует)
            If index = -1 Then
                index = GetIniIndexInSection(strings, iv.Section, iv.Key, True)
                ' A key found in neither form is skipped; this method never adds lines.
                If index = -1 Then Continue For
            End If
            Dim stringValue As String = strings.GetValue(index)
            Dim eq As Integer = stringValue.IndexOf("=", 0)
            ' A line found commented out is always rewritten, even when its value already matches,
            ' so the key becomes active, also after leading spaces.
            If Not stringValue.Substring(eq + 1).Trim = iv.Value OrElse stringValue.TrimStart.StartsWith("#") Then
                ' The rewritten line loses its indentation, its spacing and anything after the
                ' value. For example, key "port" with value "8080" becomes "port = 8080".
                strings.SetValue($"{iv.Key} = {iv.Value}", index)
                flagUpd = True
            End If
        Next
        If flagUpd Then File.WriteAllLines(pathToFile, strings, System.Text.Encoding.Default) ' через WriteAllLines, потому что есть русские символы в файле.
    End Sub

    ''' <summary>
    ''' Обновление INI-файла, значения которого передаются как словарь.
    ''' </summary>
    ''' <param name="pathToFile">Путь к файлу.</param>
    ''' <param name="dict">Словарь.</param>
    Friend Sub IniUpdate(ByVal pathToFile As String, ByVal dict As Dictionary(Of String, String))
        Dim strings As String() = File.ReadAllLines(pathToFile)
        Dim flagUpd As Boolean = False
        For Each kvp As KeyValuePair(Of String, String) In dict
            Dim key As String = kvp.Key.Trim
            Dim index As Integer = GetIniIndex(strings, key, False)
            ' Если не нашли стоку в неактивном состоянии, ищем ещё раз в активном (подразумевается, что ключ отсутствует)
            If index = -1 Then
                index = GetIniIndex(strings, key, True)
                If index = -1 Then Continue For
            End If
            Dim stringValue As String = strings.GetValue(index)
            Dim eq As Integer = stringValue.IndexOf("=", 0)
            If Not stringValue.Substring(eq + 1).Trim = kvp.Value.Trim OrElse stringValue.TrimStart.StartsWith("#") Then
                strings.SetValue($"{key} = {kvp.Value.Trim}", index)
                flagUpd = True
            End If
        Next
        ' Encoding.UTF8 writes a byte-order mark at the start of the file.
        If flagUpd Then File.WriteAllLines(pathToFile, strings, System.Text.Encoding.UTF8)
    End Sub

    ''' <summary>
    ''' Обновление INI-файла, значения которого передаются как словарь. При записи значений между ключом и значением не будет пробелов.
    ''' </summary>
    ''' <param name="pathToFile">Путь к файлу.</param>
    ''' <param name="dict">Словарь.</param>
    Friend Sub IniUpdateWithoutSpaces(ByVal pathToFile As String, ByVal dict As Dictionary(Of String, String))
        Dim strings As String() = File.ReadAllLines(pathToFile)
        Dim flagUpd As Boolean = False
        For Each kvp As KeyValuePair(Of String, String) In dict
            Dim key As String = kvp.Key.Trim
            Dim index = GetIniIndex(strings, key, False)
            ' Если не нашли стоку в неактивном состоянии, ищем ещё раз в активном (подразумевается, что ключ отсутствует)
            If index = -1 Then
                index = GetIniIndex(strings, key, True)
                If index = -1 Then Continue For
            End If
            Dim stringValue As String = strings.GetValue(index)
            Dim eq As Integer = stringValue.IndexOf("=", 0)
            If Not stringValue.Substring(eq + 1).Trim = kvp.Value.Trim OrElse stringValue.TrimStart.StartsWith("#") Then
                strings.SetValue($"{key}={kvp.Value.Trim}", index)
                flagUpd = True
            End If
        Next
        If flagUpd Then File.WriteAllLines(pathToFile, strings, System.Text.Encoding.Default)
    End Sub

    ''' <summary>
    ''' Поиск строки в ini-файле в указаном разделе с указанным ключом.
    ''' </summary>
    ''' <param name="strings">Массив строк ini-файла.</param>
    ''' <param name="section">Нужный раздел.</param>
    ''' <param name="key">Нужный ключ.</param>
    ''' <param name="isCommentedOut">Если Истина, то ищем закомментированную строчку.</param>
    ''' <returns>Номер строки в массиве ini-файла.</returns>
    Friend Function GetIniIndexInSection(ByVal strings As String(), ByVal section As String, ByVal key As String, ByVal isCommentedOut As Boolean) As Integer
        Dim usedSection As String = ""
        Dim index As Integer = -1
        For Each l As String In strings
            index += 1
            l = l.Trim
            If l.StartsWith("[") AndAlso l.EndsWith("]") Then
                ' Закидываем текущий раздел в usedSection
                usedSection = l.Substring(1, l.LastIndexOf("]") - 1)
            Else
                ' Section and key comparisons are exact and case-sensitive. Lines before the first
                ' header belong to section "".
                If section = usedSection Then
                    If isCommentedOut Then
                        If l.StartsWith("#") Then
                            ' All leading "#" characters are removed, so "##key = 1" matches as a
                            ' commented-out key.
                            l = l.TrimStart("#"c)
                        Else
                            Continue For
                        End If
                    Else
                        If l.StartsWith("#") Then Continue For
                    End If
                    ' Lines without "=" are skipped, even inside the right section.
                    Dim equ As Integer = l.IndexOf("=", 0)
                    If equ > -1 AndAlso l.Substring(0, equ).Trim = key Then
                        Return index
                    End If
                End If
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Поиск строки в ini-файле с указаным ключом.
    ''' </summary>
    ''' <param name="strings">Массив строк ini-файла.</param>
    ''' <param name="key">Нужный ключ.</param>
    ''' <param name="isCommentedOut">Если Истина, то ищем закомментированную строчку.</param>
    ''' <returns>Номер строки в массиве ini-файла.</returns>
    Friend Function GetIniIndex(ByVal strings As String(), ByVal key As String, ByVal isCommentedOut As Boolean) As Integer
        Dim index As Integer = -1
        For Each line As String In strings
            index += 1
            line = line.Trim
            ' Sections are ignored, so a key that appears in two sections always resolves to its
            ' first occurrence in the file.
            If Not line.StartsWith("[") AndAlso line.Contains("=") Then
                If isCommentedOut Then
                    If line.StartsWith("#") Then
                        line = line.TrimStart("#"c)
                    Else
                        Continue For
                    End If
                Else
                    If line.StartsWith("#") Then Continue For
                End If
                Dim equ As Integer = line.IndexOf("=", 0)
                ' The key comparison here is case-sensitive, unlike GetIniValue.
                If line.Substring(0, equ).Trim = key Then Return index
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Получение значения из файла ini.
    ''' </summary>
    ''' <param name="pathToIniFile">Файл ini.</param>
    ''' <param name="param">Параметр.</param>
    ''' <returns>Значение параметра.</returns>
    Friend Function GetIniValue(ByVal pathToIniFile As String, ByVal param As String) As String
        For Each line As String In File.ReadAllLines(pathToIniFile, System.Text.Encoding.Default)
            line = line.Trim
            If Not line.StartsWith("#") AndAlso Not line.StartsWith("[") Then
                Dim equ As Integer = line.IndexOf("=", 0)
                ' Matching is case-insensitive and ignores sections; the first active match wins.
                ' A missing key and an empty value both give "".
                If Not equ = -1 AndAlso line.Substring(0, equ).Trim.ToUpper = param.ToUpper Then Return line.Substring(equ + 1).Trim
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Получение словаря параметров из INI-файла.
    ''' </summary>
    ''' <param name="pathToIniFile">Путь к INI-файлу.</param>
    ''' <returns>Словарь.</returns>
    Friend Function GetIniDictionary(ByVal pathToIniFile As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For Each line As String In File.ReadAllLines(pathToIniFile, System.Text.Encoding.Default)
            line = line.Trim
            If Not line.StartsWith("#") AndAlso Not line.StartsWith("[") Then
                Dim equ As Integer = line.IndexOf("=", 0)
                If Not equ = -1 Then
                    Dim k As String = line.Substring(0, equ).Trim
                    Dim v As String = line.Substring(equ + 1).Trim
                    ' Entries with an empty key or an empty value are left out.
                    If Not String.IsNullOrWhiteSpace(k) AndAlso
                            Not String.IsNullOrWhiteSpace(v) Then
                        Try
                            ' For duplicate keys the first value is kept and the exception from
                            ' Add is swallowed. Keys are case-sensitive, so "Port" and "port"
                            ' become separate entries.
                            d.Add(k, v)
                        Catch ex As ArgumentException
                        End Try
                    End If
                End If
            End If
        Next
        Return d
    End Function

    ''' <summary>
    ''' Извлечение секций, ключей и значений из файла ini.
    ''' </summary>
    ''' <param name="pathToIniFile">Файл ini.</param>
    ''' <param name="iniValues">Список пар [секция, ключ, значение], в который добавляются найденные значения.</param>
    Friend Sub GetIniValues(ByVal pathToIniFile As String, ByRef iniValues As List(Of IniValue))
        Dim sect As String = ""
        For Each line As String In File.ReadAllLines(pathToIniFile, System.Text.Encoding.Default)
            line = line.Trim
            If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                sect = line.Substring(1, line.LastIndexOf("]") - 1)
            Else
                If Not line.StartsWith("#") Then
                    Dim equ As Integer = line.IndexOf("=", 0)
                    If Not equ = -1 Then
                        Dim k As String = line.Substring(0, equ).Trim
                        Dim v As String = line.Substring(equ + 1).Trim
                        If Not String.IsNullOrWhiteSpace(k) AndAlso
                                Not String.IsNullOrWhiteSpace(v) Then
                            ' Found values are appended to the caller's list, which is not cleared
                            ' first. Lines before the first header get Section "".
                            iniValues.Add(New IniValue With {.Section = sect, .Key = k, .Value = v})
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Перемещение всех файлов и папок из одного каталога в другой.
    ''' </summary>
    ''' <param name="sourcePath">Исходная папка.</param>
    ''' <param name="targetPath">Целевая папка, в которую всё переносим.</param>
    Friend Sub MoveContent(ByVal sourcePath As String, ByVal targetPath As String)
        ' сначала переносим подкаталоги, потом файлы в каталоге, чтобы было быстрее
        For Each d As String In Directory.GetDirectories(sourcePath)
            ' The target folder must already exist. A name already present there makes Move throw,
            ' leaving the content split between both folders.
            Directory.Move(d, Path.Combine(targetPath, New DirectoryInfo(d).Name))
        Next
        For Each f As String In Directory.GetFiles(sourcePath)
            File.Move(f, Path.Combine(targetPath, Path.GetFileName(f)))
        Next
    End Sub

    ''' <summary>
    ''' Копирование всего каталога со всеми подкаталогами.
    ''' </summary>
    ''' <param name="sourcePath">Исходная папка.</param>
    ''' <param name="targetPath">Папка-получатель.</param>
    ''' <param name="excludeFiles">Список файлов, которые копировать не нужно.</param>
    ''' <param name="excludeDirs">Список каталогов, которые копировать не нужно.</param>
    Friend Sub CopyAll(ByVal sourcePath As String, ByVal targetPath As String, Optional excludeFiles As List(Of String) = Nothing, Optional excludeDirs As List(Of String) = Nothing)
        If excludeFiles Is Nothing Then excludeFiles = New List(Of String)
        If excludeDirs Is Nothing Then excludeDirs = New List(Of String)

        Dim sourceDir As New DirectoryInfo(sourcePath)
        Dim targetDir As New DirectoryInfo(targetPath)
        ' Проверяем наличие выходной директории.
        Directory.CreateDirectory(targetDir.FullName)
        ' Копируем все файлы в выходную директорию.
        For Each fi As FileInfo In sourceDir.GetFiles()
            ' Exclusions match by bare name, case-sensitively, at every depth, because the same
            ' lists are passed down. Existing files in the target are overwritten.
            If Not excludeFiles.Any(Function(f) f = fi.Name) AndAlso
                    Not fi.Name = "monitor.sock" AndAlso
                    Not fi.Name.StartsWith("\\.") Then
                fi.CopyTo(Path.Combine(targetDir.FullName, fi.Name), True)
            End If
        Next
        ' Копируем все подкаталоги внутри этого каталога.
        For Each diSourceSubDir In sourceDir.GetDirectories()
            If Not excludeDirs.Any(Function(f) f = diSourceSubDir.Name) Then
                Dim nextTargetDir As DirectoryInfo = targetDir.CreateSubdirectory(diSourceSubDir.Name)
                CopyAll(diSourceSubDir.ToString(), nextTargetDir.ToString(), excludeFiles, excludeDirs)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Копирование всего каталога со всеми подкаталогами по дате последнего изменения.
    ''' </summary>
    ''' <param name="sourcePath">Исходная папка.</param>
    ''' <param name="targetPath">Папка-получатель.</param>
    ''' <param name="dateFrom">Дата, начиная с которой копируем файлы.</param>
    Friend Sub CopyAll_DateFrom(ByVal sourcePath As String, ByVal targetPath As String, ByVal dateFrom As Date, ByRef countFiles As Integer)
        Dim sourceDir As New DirectoryInfo(sourcePath)
        Dim targetDir As New DirectoryInfo(targetPath)
        ' Проверяем наличие выходной директории.
        Directory.CreateDirectory(targetDir.FullName)
        ' Копируем все файлы в выходную директорию.
        For Each fi As FileInfo In sourceDir.GetFiles()
            ' stdout and stderr are skipped at every depth. The comparison uses the local
            ' LastWriteTime. countFiles is only ever incremented, so its start value comes from
            ' the caller.
            If Not fi.Name = "stdout" AndAlso
                    Not fi.Name = "stderr" AndAlso
                    fi.LastWriteTime >= dateFrom Then
                fi.CopyTo(Path.Combine(targetDir.FullName, fi.Name), True)
                countFiles += 1
            End If
        Next
        ' Копируем все подкаталоги внутри этого каталога.
        For Each diSourceSubDir In sourceDir.GetDirectories()
            ' Subfolders are created even when none of their files are new enough, so empty
            ' folders can appear in the target.
            Dim nextTargetDir As DirectoryInfo = targetDir.CreateSubdirectory(diSourceSubDir.Name)
            CopyAll_DateFrom(diSourceSubDir.FullName, nextTargetDir.ToString(), dateFrom, countFiles)
        Next
    End Sub

    Friend Function GetKServerURL(ByVal pathToPK As String) As String
        ' The result stays "" when client.ini is missing or has no host.
        GetKServerURL = String.Empty
        ' Находим путь к kserver из client.ini
        Dim pathToClientIni As String = Path.Combine(pathToPK, "Client", "client.ini")
        If File.Exists(pathToClientIni) Then
            GetKServerURL = GetIniValue(pathToClientIni, "host")
            ' Если найден хост
            If Not String.IsNullOrWhiteSpace(GetKServerURL) Then
                ' Ищем httpsPort в monitor.ini
                Dim port As String = ""
                If File.Exists(Path.Combine(pathToPK, "monitor.ini")) Then
                    port = GetIniValue(Path.Combine(pathToPK, "monitor.ini"), "httpsPort")
                End If
                If String.IsNullOrWhiteSpace(port) Then
                    ' Ищем port в client.ini
                    port = GetIniValue(pathToClientIni, "port")
                Else
                    ' Добавляем "https://" в начало, если найден httpsPort
                    GetKServerURL = $"https://{GetKServerURL}"
                End If
                ' Если найден порт, то добавляем его к УРЛу
                If Not String.IsNullOrWhiteSpace(port) Then GetKServerURL = $"{GetKServerURL}:{port}"
                ' The whole URL, host included, is lower-cased.
                GetKServerURL = GetKServerURL.ToLower
            End If
        End If
    End Function

#End Region
#End Region

End Module
