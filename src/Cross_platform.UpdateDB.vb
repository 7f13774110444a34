' Runs one update session against the update server. It sends the registration and version as
' query parameters. From the response headers it takes credentials, the distributor id and the
' update numbers, and from the body it reads the list of database volumes. It then marks which
' volumes already match, checks free disk space, and downloads what is missing either straight
' into Base or into a temp folder. Volumes fetched into the temp folder are moved into Base only
' when every download succeeded. The outcome is folded into one UpdateResult, which drives the
' restart, health report, result message and notifications.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading

Partial Module Cross_platform

    Public Sub UpdateDB()
        #Region "Объявление переменных"
        Dim netV As Boolean = False 'Определяет режим синхронизации: со всеми физическими томами будет запрошена только актуальная версия, без передачи содержимого
        Dim AsrpLogin As String = ""
        Dim AsrpPswd As String = ""
        Dim OrsHost As String = ""
        Dim OrsLogin As String = ""
        Dim OrsPswd As String = ""
        Dim productsJSON As String = ""
        Dim res As String = ""
        Dim updDate As String = ""
#End Region
        ' netV is forced on here, so the server is always asked in the version-only mode and the
        ' products header is always read.
        netV = True
        Dim lstToms As List(Of DatabaseVolume)
        ToDoKSLog()
        AddToLog(String.Format("Запрос обновлений с сервера {0} для рег. № {1}.", _Settings.URL, _Settings.RegNumber), True, True, True)
        Dim Webclient As New WebClient
        Webclient.Proxy = _proxy
        Webclient.Encoding = Encoding.UTF8
        ' All response headers are read inside this block, because the WebClient and its
        ' ResponseHeaders are disposed when the Using ends.
        Using Webclient
            Dim parameters As New System.Collections.Specialized.NameValueCollection
            parameters.Add("id", _Settings.RegNumber)
            parameters.Add("netV", netV)
            parameters.Add("major", _thisVersion.Major)
            parameters.Add("minor", _thisVersion.Minor)
            parameters.Add("build", _thisVersion.Build)
            parameters.Add("hand", _isGUI)
            parameters.Add("lnx", True)
            Webclient.QueryString.Add(parameters)
            ' The body is kept in res and parsed after the Using block; any HTTP failure raised by
            ' DownloadString propagates out of UpdateDB unhandled.
            res = Webclient.DownloadString(New Uri(_Settings.URL & "/api/Values"))
            ' When the server sends an errMsg header, the body is treated as the error text and
            ' the whole update is aborted with it.
            If Not IsNothing(Webclient.ResponseHeaders("errMsg")) Then Throw New OperationCanceledException(res)
            If Not IsNothing(Webclient.ResponseHeaders("asru")) Then AsrpLogin = Webclient.ResponseHeaders("asru")
            If Not IsNothing(Webclient.ResponseHeaders("asrp")) Then AsrpPswd = Webclient.ResponseHeaders("asrp")
            ' Missing credentials only produce a warning, since they are used later only for
            ' HealthControl.
            If String.IsNullOrWhiteSpace(AsrpLogin) OrElse String.IsNullOrWhiteSpace(AsrpPswd) Then
                AddToLog("ВНИМАНИЕ! Не удалось получить учётные данные АСРП.", True, True, True)
            End If
            If Not IsNothing(Webclient.ResponseHeaders("orsh")) Then OrsHost = Webclient.ResponseHeaders("orsh")
            If Not IsNothing(Webclient.ResponseHeaders("orsu")) Then OrsLogin = Webclient.ResponseHeaders("orsu")
            If Not IsNothing(Webclient.ResponseHeaders("orsp")) Then OrsPswd = Webclient.ResponseHeaders("orsp")
            ' Shared fields such as _distrID, _updNumber and _annualNumber are cleared before
            ' reading, so a value from an earlier run cannot survive a response that lacks the
            ' header.
            _distrID = String.Empty
            If Not IsNothing(Webclient.ResponseHeaders("did")) Then _distrID = Webclient.ResponseHeaders("did")
            If String.IsNullOrWhiteSpace(_distrID) Then
                Throw New OperationCanceledException("Информация о дистрибьюторе не получена, наиболее вероятная причина - на стороне клиента блокируется приём нестандартных http-заголовков.")
            End If
            ' A day header means the server is postponing this client. A NoUpd health report is
            ' sent when a KServerURL is configured, and the method exits before any volume is
            ' touched.
            If Not IsNothing(Webclient.ResponseHeaders("day")) Then
                AddToLog("Получение обновлений будет доступно позже.", True, True, True)
                If Not String.IsNullOrWhiteSpace(_Settings.KServerURL) Then HealthControl(AsrpLogin, AsrpPswd, UpdateResult.NoUpd, OrsHost, OrsLogin, OrsPswd)
                _resultMsg = String.Format("Результат: Получение обновлений в автоматическом режиме будет доступно с {0} числа.", Webclient.ResponseHeaders("day"))
                Exit Sub
            End If
            updDate = String.Empty
            If Not IsNothing(Webclient.ResponseHeaders("dateOfPrice")) Then updDate = Webclient.ResponseHeaders("dateOfPrice")
            ' The date is prefixed with the word " от " only when present, so the log line at 82
            ' reads as just the number when no date came back.
            If Not String.IsNullOrWhiteSpace(updDate) Then updDate = " от " & updDate
            _updNumber = String.Empty
            If Not IsNothing(Webclient.ResponseHeaders("updN")) Then _updNumber = Webclient.ResponseHeaders("updN")
            If String.IsNullOrWhiteSpace(_updNumber) Then
                Throw New OperationCanceledException("Не определен текущий № обновления.")
            End If
            _annualNumber = String.Empty
            If Not IsNothing(Webclient.ResponseHeaders("annN")) Then _annualNumber = Webclient.ResponseHeaders("annN")
            ' The annual number is required only when IgnoreAnnualUpd is set, because it is then
            ' used to pick the volumes to skip.
            If String.IsNullOrWhiteSpace(_annualNumber) AndAlso _Settings.IgnoreAnnualUpd Then
                Throw New OperationCanceledException("Не определен № ежегодного обновления.")
            End If
            productsJSON = String.Empty
            If netV AndAlso Not IsNothing(Webclient.ResponseHeaders("products")) Then productsJSON = Webclient.ResponseHeaders("products")
        End Using
        ' The body must deserialize to a non-empty volume list; an empty or unparsable list aborts
        ' the run.
        lstToms = JSON_DeserializeToObject(res, GetType(List(Of DatabaseVolume)))
        If IsNothing(lstToms) OrElse lstToms.Count < 1 Then Throw New OperationCanceledException("ВНИМАНИЕ! Не удалось получить от сервера информацию о составе комплекта. Обратитесь к Вашему представителю для устранения данной проблемы.")
        ' Every volume name is later joined to the Base or temp folder with Path.Combine. Any name
        ' that is not a bare file name therefore aborts the run before a file is deleted, written
        ' or moved.
        For Each vol As DatabaseVolume In lstToms
            If Not IsPlainFileName(vol.FileName) Then
                Throw New OperationCanceledException(String.Format("ВНИМАНИЕ! Получено недопустимое имя тома: {0}", vol.FileName))
            End If
        Next
        AddToLog(String.Format("Получена информация об обновлении № {0}{1}.", _updNumber, updDate), True, True, True)
        If netV AndAlso Not String.IsNullOrWhiteSpace(_Settings.PathToPK) Then Add_compound(productsJSON)


        AddToLog("Анализ томов в папке Base.", True, True, True)
        'Подготовка и анализ
        If _Settings.IgnoreAnnualUpd Then
            ' Volumes belonging to the annual update are flagged IsUpdated, so every later "Not
            ' t.IsUpdated" filter leaves them out of analysis, space checks and downloads.
            For Each physFile As DatabaseVolume In (From t As DatabaseVolume In lstToms Where t.UpdateName = _annualNumber)
                physFile.IsUpdated = True
                AddToLog(String.Format("{0} > пропущен.", physFile.FileName), True, True, True)
            Next
        End If
        Dim pathToFolder As String
        ' In temp mode, volumes are first checked against Base. Those still not marked updated are
        ' then checked against the temp folder, where partial downloads may already exist.
        If _Settings.IsTemp Then
            pathToFolder = _Settings.PathToTemp
            AnalysisDB((From t As DatabaseVolume In lstToms Where Not t.IsUpdated).ToList, _Settings.PathToBase, False, False, False)
            If (From t As DatabaseVolume In lstToms Where Not t.IsUpdated).Any Then
                AddToLog("Следующие действия выполняются с временной папкой.", True, True, True)
                AnalysisDB((From t As DatabaseVolume In lstToms Where Not t.IsUpdated).ToList, _Settings.PathToTemp, True, True, True)
                Try
                    ' Files in the temp folder whose name, compared case-insensitively, matches no
                    ' volume are deleted. A failure here is logged only and does not stop the
                    ' update.
                    For Each tempFile As String In Directory.GetFiles(_Settings.PathToTemp, "*.*", SearchOption.TopDirectoryOnly)
                        Dim tempFileName As String = New FileInfo(tempFile).Name
                        If (From t As DatabaseVolume In lstToms Where t.FileName.ToUpper = tempFileName.ToUpper).Any Then
                        Else
                            File.Delete(tempFile)
                        End If
                    Next
                Catch ex As Exception
                    AddToLog(ex.Message, True, True, True)
                End Try
            End If
        Else
            pathToFolder = _Settings.PathToBase
            AnalysisDB((From t As DatabaseVolume In lstToms Where Not t.IsUpdated).ToList, _Settings.PathToBase, False, True, False)
        End If
        Dim resultCode As UpdateResult = UpdateResult.NoUpd
        Dim listIrrelFiles As List(Of String) = New List(Of String)

        ' The list of extra Base files is built now but deleted later. It also feeds the space
        ' calculation, so replace mode can count those bytes as freed. SERVICE.XML, the exclude
        ' list and every volume in the list are kept.
        If _Settings.CleanBaseFolder Then
            Dim excludeList As List(Of String) = GetExcludeList()
            For Each baseFile As String In Directory.GetFiles(_Settings.PathToBase, "*.*", SearchOption.TopDirectoryOnly)
                Dim upperName As String = New FileInfo(baseFile).Name.ToUpper()
                If upperName <> "SERVICE.XML" AndAlso Not excludeList.Exists(Function(excl) excl.ToUpper = upperName) AndAlso Not IsFileInComplect(lstToms, upperName) Then
                    listIrrelFiles.Add(baseFile)
                End If
            Next
        Else
            AddToLog("Внимание! Удаление лишних файлов в папке Base отключено.", True, True, True)
        End If
        ' Everything down to the first SendNotify runs only if at least one volume still needs
        ' data.
        If (From t As DatabaseVolume In lstToms Where Not t.IsUpdated).Any Then

            Dim totalBytesOldBase As Long = 0
            Dim pathToFile As String
            If Not _Settings.IsTemp Then
                'Определим размер удаляемых томов
                For Each lst As DatabaseVolume In (From t As DatabaseVolume In lstToms Where Not t.IsUpdated AndAlso t.CurrentSize = 0)
                    pathToFile = Path.Combine(_Settings.PathToBase, lst.FileName)
                    If File.Exists(pathToFile) Then totalBytesOldBase += New FileInfo(pathToFile).Length
                Next
                If _Settings.CleanBaseFolder Then
                    For Each t In listIrrelFiles
                        totalBytesOldBase += New FileInfo(t).Length
                    Next
                End If
            End If
            'Определим размер обновляемых томов.
            _totalBytes = 0
            For Each lst As DatabaseVolume In (From t As DatabaseVolume In lstToms Where Not t.IsUpdated)
                ' Each pending volume adds the difference between FileSource and CurrentSize. For
                ' example, 1000 and 400 add 600 bytes still to fetch.
                _totalBytes += (lst.FileSource - lst.CurrentSize)
            Next
            'Проверим наличие свободного места
            Try
                If IsLocalPath(pathToFolder) Then
                    Dim diskInfo As New DriveInfo(pathToFolder)
                    ' Example: with 500 MB free, 200 MB to be freed and 800 MB needed, the sum is
                    ' -100 MB, so the run stops with NotEnoughSpace and reports 100 MB more
                    ' needed. Figures are shown in KB by integer division.
                    If (diskInfo.AvailableFreeSpace + totalBytesOldBase - _totalBytes) < 0 Then
                        AddToLog($"ВНИМАНИЕ! На диске {diskInfo.Name} свободно {diskInfo.AvailableFreeSpace \ 1024:N0} КБ. Будет освобождено после удаления старых файлов {totalBytesOldBase \ 1024:N0} КБ. Требуется дополнительно {(_totalBytes - diskInfo.AvailableFreeSpace - totalBytesOldBase) \ 1024:N0} КБ.", True, True, True)
                        _hasError = True
                        resultCode = UpdateResult.NotEnoughSpace
                    End If
                End If
            Catch ex As Exception
                AddToLog($"ВНИМАНИЕ! Не удалось определить свободное место на диске. {ex.Message}", True, True, True)
            End Try

            If Not _hasError Then
                'Создадим уникальный идентификатор сессии.
                ' A new session id is created for each download run.
                _strGUID = Guid.NewGuid().ToString()
                ' The file server is obtained before any old volume is deleted, so a missing
                ' server aborts the run while Base is still intact.
                If Not GetFileServer(False, False) Then
                    Throw New OperationCanceledException("В данный момент отсутствуют серверы, с которых можно скачать обновление.")
                End If
                If Not _Settings.IsTemp Then
                    'Обновление в режиме замены
                    CyledexStop_withTryCatch()
                    'удаление старых версий
                    For Each lst As DatabaseVolume In (From t As DatabaseVolume In lstToms Where Not t.IsUpdated AndAlso t.CurrentSize = 0)
                        pathToFile = Path.Combine(_Settings.PathToBase, lst.FileName)
                        If File.Exists(pathToFile) Then
                            Try
                                ' Attributes are reset first so a read-only volume can still be
                                ' deleted; failing to reset is ignored. Failing to delete aborts
                                ' the run, because the download would otherwise write over a file
                                ' that is still in use.
                                File.SetAttributes(pathToFile, FileAttributes.Normal)
                            Catch exe As Exception
                            End Try
                            Try
                                File.Delete(pathToFile)
                            Catch ex As Exception
                                Throw New OperationCanceledException("Не удалось удалить старый том БД, возможно, требуется завершить работу системы Кодекс/Техэксперт. " & ex.Message)
                            End Try
                        End If
                    Next
                    If _Settings.CleanBaseFolder Then DelOldBase(listIrrelFiles)
                End If
                _durationAllDownload.Reset()

                For Each lstFile As DatabaseVolume In (From t As DatabaseVolume In lstToms Where Not t.IsUpdated)

                    ' Cancellation is checked between files, and each file starts with a fresh
                    ' ConnectControl, a cleared _notError and a reset per-file timer.
                    _token.Token.ThrowIfCancellationRequested()
                    _connCtrl = New ConnectControl
                    _notError = True
                    _durationFileDownload.Reset()

                    Download(lstFile, Path.Combine(pathToFolder, lstFile.FileName), True)

                    ' After a file downloads without error, the load balancer is queried again for
                    ' the next file. Failures here are logged only.
                    If _notError Then
                        Try
                            If Not GetFileServer(True, False) Then
                                AddToLog("Результат запроса к балансировщику нагрузки вернулся пустым (информация не получена).", True, True, True)
                            End If
                        Catch ex As Exception
                            AddToLog($"Запрос к балансировщику нагрузки завершился ошибкой. {ex.Message}", True, True, True)
                        End Try
                    End If
                Next
            End If

            ' The session is closed whether or not downloads failed.
            SessionEnd(_Settings.URL)
            If _hasError Then
                ' NotEnoughSpace is kept as the more specific cause; any other error becomes
                ' notAllDownloaded. A clean run is Moving until the temp step decides.
                If resultCode <> UpdateResult.NotEnoughSpace Then resultCode = UpdateResult.notAllDownloaded
            Else
                resultCode = UpdateResult.Moving
            End If
            SendNotify(resultCode, "", False)
        End If

        ' Volumes flagged IsTemp are moved only when no error occurred, so Base never receives a
        ' partial set.
        If (From t As DatabaseVolume In lstToms Where t.IsTemp).Any Then
            If _hasError Then
                AddToLog("ВНИМАНИЕ! Перемещение новых томов в рабочую папку не будет выполнено до тех пор, пока не будут скачаны все необходимые тома.", True, True, True)
            Else
                CyledexStop_withTryCatch()
                If _Settings.CleanBaseFolder Then
                    DelOldBase(listIrrelFiles)
                End If
                AddToLog("Перемещение новых томов в рабочую папку.", True, True, True)
                GUIUpdate(New ProgressData With {.ProgressState = "Перемещение новых томов в рабочую папку"})
                Try
                    For Each pFile As DatabaseVolume In (From t As DatabaseVolume In lstToms Where t.IsTemp)
                        ' The Base copy is deleted first because File.Move does not overwrite an
                        ' existing file.
                        File.Delete(Path.Combine(_Settings.PathToBase, pFile.FileName))
                        File.Move(Path.Combine(_Settings.PathToTemp, pFile.FileName), Path.Combine(_Settings.PathToBase, pFile.FileName))
                        AddToLog(pFile.FileName & " > перемещён.", True, True, True)
                        ' OperationCanceledException is excluded from the catch below, so a
                        ' cancellation during moving leaves the method instead of being reported
                        ' as notMoving.
                        _token.Token.ThrowIfCancellationRequested()

                    Next
                    resultCode = UpdateResult.Succsess
                Catch ex As Exception When Not TypeOf ex Is OperationCanceledException
                    AddToLog("ВНИМАНИЕ! Не удалось переместить новые тома в рабочую папку. " & ex.Message, True, True, True)
                    resultCode = UpdateResult.notMoving
                    SendNotify(resultCode, "", False)
                End Try
            End If
        ElseIf resultCode = UpdateResult.Moving Then
            resultCode = UpdateResult.Succsess
        End If
        If resultCode = UpdateResult.Succsess Then
            CyledexStop_withTryCatch()
            ClearOperUpdCache()
        End If
        ' The update is registered only for NoUpd or Succsess, never after a failed or partial
        ' run.
        If resultCode = UpdateResult.NoUpd OrElse resultCode = UpdateResult.Succsess Then
            ToDoUpdReg()
        End If
        ' KodeksStart_withTryCatch runs on every path that reaches here, including failures.
        KodeksStart_withTryCatch()
        Dim URLSettingsLogs As String = ""
        If Not String.IsNullOrWhiteSpace(_Settings.KServerURL) Then
            Sleep(3)
            URLSettingsLogs = HealthControl(AsrpLogin, AsrpPswd, resultCode, OrsHost, OrsLogin, OrsPswd)
        End If
        ' Succsess is renamed to Successful before the final message and notification, so the
        ' Select never sees Succsess or Moving.
        If resultCode = UpdateResult.Succsess Then
            resultCode = UpdateResult.Successful
        End If
        Select Case resultCode
            Case UpdateResult.NoUpd
                _resultMsg = "Результат: Все тома актуальны, обновление не требуется."
            Case UpdateResult.Successful
                _resultMsg = "Результат: Обновление завершено успешно."
            Case UpdateResult.notAllDownloaded
                _resultMsg = "Результат: Не удалось скачать все необходимые тома! Обратитесь к Вашему представителю для устранения данной проблемы."
            Case UpdateResult.notMoving
                _resultMsg = "Результат: Не удалось переместить новые тома в рабочую папку!"
            Case UpdateResult.NotEnoughSpace
                _resultMsg = "Результат: Недостаточно места для обновления баз данных!"
        End Select
        SendNotify(resultCode, URLSettingsLogs, True)
        SendDetail()
    End Sub

    ''' <summary>
    ''' Accepts only a bare file name. Null or empty, "." and "..", any invalid file-name character,
    ''' any directory part or a rooted path all return False. For example, "dir/vol" fails because
    ''' GetFileName yields "vol", which differs from the input.
    ''' </summary>
    Private Function IsPlainFileName(fileName As String) As Boolean
        If String.IsNullOrEmpty(fileName) Then Return False
        If fileName = "." OrElse fileName = ".." Then Return False
        If fileName.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then Return False
        Return Path.GetFileName(fileName) = fileName AndAlso Not Path.IsPathRooted(fileName)
    End Function

End Module
