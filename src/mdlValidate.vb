Imports System.IO
Imports System.Xml
Imports System.Xml.Schema

Module mdlValidate
	''' <summary>
	''' This name is used only in the log. The file actually checked is the path passed to
	''' XMLValidate.
	''' </summary>
	Public XMLFile As String = "0150_10.06.S_001.xml" ' XML-Файл
	''' <summary>
	''' Messages accumulate across calls and are never cleared here.
	''' </summary>
	Public strLog As String = ""	' Лог-файл
    Private isValid As Boolean = True ' True, если XML-файл корректен,False - XML-файл некорректен

	Public Sub XMLValidate(ByVal strName As String)
		' Module-level state survives between calls, so the flag must be reset for each file.
		isValid = True

		Dim reader As XmlReader	' XML файл
		
		Dim documents As String	' Все файлы схемы XML
		
		Dim settings As XmlReaderSettings ' Параметры используются для создания нового экземпляра XmlReader.
		
		' 1. Проверить наличие каталога с файлами схемы XML и записать путь
		Dim pXSD As String = New DirectoryInfo(CurDir() & "\..\XSD\").FullName
		documents = "*.xsd"

		strLog = strLog + vbCrLf + vbCrLf + "Проверка XML-файла """ + XMLFile + """..."
		
		' Проверить наличие каталога с файлами XSD
		If Not Directory.Exists(pXSD) Then
			' Only the first missing directory is logged, and the method ends without a result
			' line.
			strLog = strLog + vbCrLf + "Отсутствует каталог: """ + pXSD + """"
		Else
            ' Проверить наличие каталога "schemas\smev3" с файлами схемы XML
            If Not Directory.Exists(pXSD + "schemas\smev3") Then
                strLog = strLog + vbCrLf + "Отсутствует каталог: """ + pXSD + "schemas\smev3"""
            Else
                ' Проверить наличие каталога "schemas\egisso" с файлами схемы XML
                If Not Directory.Exists(pXSD + "schemas\egisso") Then
                    strLog = strLog + vbCrLf + "Отсутствует каталог: """ + pXSD + "schemas\egisso"""
                Else
                    ' 2. Задать значения параметров использования для возвращаемого объекта XmlReader
                    settings = New XmlReaderSettings
                    settings.ValidationFlags = settings.ValidationFlags + XmlSchemaValidationFlags.ReportValidationWarnings
                    settings.ValidationType = ValidationType.Schema

                    ' Добавить файлы схемы XML
                    For Each strFile As String In Directory.GetFiles(pXSD, documents)
                        ' Passing Nothing as the target namespace makes each schema use the
                        ' targetNamespace declared in its own file.
                        settings.Schemas.Add(Nothing, strFile)
                    Next
                    For Each strFile As String In Directory.GetFiles(pXSD + "schemas\smev3", documents)
                        settings.Schemas.Add(Nothing, strFile)
                    Next
                    For Each strFile As String In Directory.GetFiles(pXSD + "schemas\egisso", documents)
                        settings.Schemas.Add(Nothing, strFile)
                    Next
                    ' Without a handler, schema errors would throw XmlSchemaValidationException,
                    ' which the Catch below does not handle. With it, reading continues and every
                    ' error is logged.
                    AddHandler settings.ValidationEventHandler, New ValidationEventHandler(AddressOf MyValidationEventHandler)

                    ' Создать новый экземпляр XmlReader
                    ' Вызвать обработчик событий ValidationEventHandler, если XML-файл проверяется
                    ' с помощью settings.ValidationType = ValidationType.Schema
                    reader = XmlReader.Create(strName, settings)

                    ' An XmlException means the file is not well-formed. Reading stops at that
                    ' point and the message is logged.
                    Try
                        ' 3. Проверить файл XML на соответствие схеме XML
                        ' Выполнить проверку узлов XML-файла в цикле
                        While (reader.Read())
                            ' Если найдена ошибка, то поймать исключение и освободить ресурсы объекта XmlReader
                            ' Закроется процесс открытия XML файла, не затрагивая процесс открытия других файлов схемы XML
                    
                        End While
                    Catch ex As XmlException
                        isValid = False
                        strLog = strLog + vbCrLf + ex.Message
                    End Try
                    reader.Close()
                   	
                    ' Записать в лог-файл результат проверки
                    If isValid Then
                        strLog = strLog + vbCrLf + "XML-файл """ + XMLFile + """ проверен на корректность"
                    Else
                        strLog = strLog + vbCrLf + "XML-файл """ + XMLFile + """ не прошел проверку"
                    End If
                End If
            End If
        End If
    End Sub

	Public Sub MyValidationEventHandler(ByVal sender As Object, ByVal args As ValidationEventArgs)
		' A warning also marks the file as failed.
		isValid = False
		If args.Severity = XmlSeverityType.Warning Then
			strLog = strLog + vbCrLf + "Ошибка: " + args.Message
		Else
			strLog = strLog & vbCrLf & "В строке " & args.Exception.LineNumber & ":" & args.Exception.LinePosition & " ошибка: " & args.Message
		End If
	End Sub
End Module
