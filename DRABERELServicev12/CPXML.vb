' Reads a license file, decrypts it into XML, checks it against a schema stored as an assembly
' resource, and extracts the customer number, the serial number, the access code and a list of
' per-product licenses. ParseLicenseFile runs these steps in order: read the file,
' DecryptLicenseFile, LoadXml, ValidateXMLConformsToSchema, then a forward walk over the element
' nodes. Schema-reading problems reach the validator through ValidationEventHandler, which writes
' into instance fields that InitializeValidationEventHandler resets at the start of each
' validation, so concurrent validations on one instance would share that state. Option Compare
' Text makes the = comparisons on element names and on the error text case-insensitive.
Option Compare Text

Imports System
Imports System.IO
Imports System.Xml
Imports System.Xml.Schema
Imports System.Reflection

Class CPXML
    ''' <summary>
    ''' Holds only the latest message, because the handler overwrites it rather than appending, so
    ''' when several events fire only the last one survives.
    ''' </summary>
    Private m_strValidationErrors As String = ""
    Private m_bValidationErrors As Boolean = False

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Returns True with code 0 and "Success" only if the resource is found, the schema and the
    ''' document are read without an exception, and no event was recorded. Every other outcome sets
    ''' code 5 and puts a message or the exception text in strError.
    ''' </summary>
    Public Function ValidateXMLConformsToSchema(ByVal oXmlDoc As XmlDocument, ByVal strXSDName As String, ByRef lErrorCode As Long, ByRef strError As String) As Boolean
        'Check to make sure the xml passed in matches the xsd

        Globals.g_ErrorLog.WriteDebugMessage("Attempting to validate xsd " & strXSDName)

        ' Clears any message left by an earlier call so that it cannot fail this validation.
        InitializeValidationEventHandler()

        Try
            'obtain our XSD embedded resource
            Dim oXsdStream As Stream
            Dim oAssembly As Assembly
            Dim strXSDFullName As String = ""
            Dim i As Integer
            oAssembly = Assembly.GetExecutingAssembly()

            'Need to 1st find out what the actual name of the resource is including the namespace...
            Dim strAllAssemblyResources() As String
            strAllAssemblyResources = oAssembly.GetManifestResourceNames()
            ' Resource names carry a namespace prefix, so the match is by suffix and the first hit
            ' wins, e.g. "PLicenseFileSchema.xsd" matches "<namespace>.PLicenseFileSchema.xsd".
            ' EndsWith is a .NET method and stays case-sensitive despite Option Compare Text.
            For i = 0 To strAllAssemblyResources.Length - 1
                If strAllAssemblyResources(i).EndsWith(strXSDName) Then
                    strXSDFullName = strAllAssemblyResources(i)
                    Exit For
                End If
            Next

            ' An empty name means no resource matched the suffix.
            If strXSDFullName.Length = 0 Then
                lErrorCode = 5
                m_strValidationErrors = "Unable to locate XSD resources: " & strXSDName
                strError = m_strValidationErrors
                Return False
            End If

            Globals.g_ErrorLog.WriteDebugMessage("Attempting to load assembly resource: " & strXSDFullName)

            oXsdStream = oAssembly.GetManifestResourceStream(strXSDFullName)

            If oXsdStream Is Nothing Then
                lErrorCode = 5
                m_strValidationErrors = "Unable to locate XSD resources: " & strXSDFullName
                strError = m_strValidationErrors
                Return False
            End If

            Globals.g_ErrorLog.WriteDebugMessage("Attempting to read xml schema")
            strError = "Unable to read xml schema"

            ' Problems found while parsing the schema go to ValidationEventHandler instead of
            ' throwing, so they surface later through the m_strValidationErrors check.
            Dim oXmlSchema As XmlSchema = XmlSchema.Read(oXsdStream, AddressOf ValidationEventHandler)

            'Set validation settings
            Dim oXmlTextReaderSettings As New XmlReaderSettings
            oXmlTextReaderSettings.ValidationType = ValidationType.Schema
            oXmlTextReaderSettings.Schemas.Add(oXmlSchema)

            'Creating the text Reader for the xml doc.
            Globals.g_ErrorLog.WriteDebugMessage("Attempting to create xml reader")
            strError = "Unable to create xml reader"
            ' The loaded document is serialized through OuterXml and parsed again, so the schema
            ' check runs as this reader consumes it.
            Dim oXmlReader As XmlReader = XmlReader.Create(New StringReader(oXmlDoc.OuterXml), oXmlTextReaderSettings)

            'Read the xml..
            Globals.g_ErrorLog.WriteDebugMessage("Attempting to read xml")
            strError = "Unable to read xml"
            ' Reading to the end is what drives validation. No handler is attached to these
            ' settings, so a document that breaks the schema raises an exception here and ends in
            ' the Catch with code 5.
            While (oXmlReader.Read())
            End While

            oXsdStream.Close()
            oXmlReader.Close()

            ' A message recorded while the schema was being read makes the call fail with that
            ' message, even though the document itself was read.
            If m_strValidationErrors = "" Then
                lErrorCode = 0
                strError = "Success"
                Return True
            Else
                lErrorCode = 5
                strError = m_strValidationErrors
                Return False
            End If
        Catch e As Exception
            lErrorCode = 5
            strError = e.ToString
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Parses the license file at the default path given by LicenseFilePath.
    ''' </summary>
    Public Function ParseLicenseFile(ByVal udtLicenseArray As ArrayList, ByRef lCustomerNumber As Long, ByRef strSerialNumber As String, ByRef strAccessCode As String, ByRef lErrorCode As Long, ByRef strError As String) As Boolean
        'Takes the encrypted file and gets the info...
        Dim strPath As String
        strPath = Me.LicenseFilePath
        Return ParseLicenseFile(udtLicenseArray, lCustomerNumber, strSerialNumber, strAccessCode, lErrorCode, strError, strPath)
    End Function

    ''' <summary>
    ''' Returns True only after the whole walk completes. If an element is absent, the matching
    ''' ByRef output keeps whatever value the caller passed in.
    ''' </summary>
    Public Function ParseLicenseFile(ByVal udtLicenseArray As ArrayList, ByRef lCustomerNumber As Long, ByRef strSerialNumber As String, ByRef strAccessCode As String, ByRef lErrorCode As Long, ByRef strError As String, ByVal strLicenseFilePath As String) As Boolean
        Dim strLicensePFLMXSD As String = "PLicenseFileSchema.xsd"
        Dim udtLicence As CLicense = Nothing
        Dim strDecrypedXMLLicenseFile As String = ""

        strError = "Unknown Error"

        ' The caller's list is emptied first, so a failed parse leaves it either empty or, if the
        ' walk throws partway, holding the licenses added up to that point.
        udtLicenseArray.Clear()

        Try
            'Open the file to a stream reader...
            strError = "Error Opening file: " & strLicenseFilePath
            Dim reader As StreamReader
            reader = File.OpenText(strLicenseFilePath)
            'Read the file into a string
            strError = "Error reading file: " & strLicenseFilePath
            Dim strEncryptedFileContents As String
            strEncryptedFileContents = reader.ReadToEnd
            reader.Close()

            'Decrypt the file...
            If Not Me.DecryptLicenseFile(strEncryptedFileContents, strDecrypedXMLLicenseFile, lErrorCode, strError) Then
                strError = "Error decrypting file: " & strLicenseFilePath
                Return False
            End If

            'load the decryped file into an xml doc
            Dim oXmlDoc As XmlDocument = New XmlDocument
            strError = "Error loading decrypted xml"
            oXmlDoc.LoadXml(strDecrypedXMLLicenseFile)

            'Verify xml conforms to our xsd...
            If Not Me.ValidateXMLConformsToSchema(oXmlDoc, strLicensePFLMXSD, lErrorCode, strError) Then
                Return False
            End If

            'extract the license info
            Dim oXNR As XmlNodeReader
            oXNR = New XmlNodeReader(oXmlDoc)

            Dim nodeName As String
            ' Each value element advances one node to reach its text. License starts a new
            ' CLicense, and NumSeats adds it to the list, so
            ' <License><ProductName>A</ProductName>…<NumSeats>5</NumSeats></License> adds one
            ' entry. A ProductName seen before any License dereferences Nothing and returns code
            ' 7.
            While oXNR.Read()
                If oXNR.NodeType = Xml.XmlNodeType.Element Then
                    nodeName = oXNR.Name
                    If nodeName = "CustomerNumber" Then
                        oXNR.Read()
                        ' The text is converted implicitly to Long, so non-numeric or empty
                        ' content throws and returns code 7.
                        lCustomerNumber = oXNR.Value.ToString
                    ElseIf nodeName = "FLMSerialNumber" Then
                        oXNR.Read()
                        strSerialNumber = oXNR.Value.ToString
                    ElseIf nodeName = "FLMAccessCode" Then
                        oXNR.Read()
                        strAccessCode = oXNR.Value.ToString

                        'Start collecting the Licenses...
                    ElseIf nodeName = "License" Then
                        udtLicence = New CLicense
                    ElseIf nodeName = "ProductName" Then
                        oXNR.Read()
                        udtLicence.ProductName = oXNR.Value.ToString
                    ElseIf nodeName = "SerialNumber" Then
                        oXNR.Read()
                        udtLicence.SerialNumber = oXNR.Value.ToString
                    ElseIf nodeName = "AccessCode" Then
                        oXNR.Read()
                        udtLicence.AccessCode = oXNR.Value.ToString
                    ElseIf nodeName = "NumSeats" Then
                        oXNR.Read()
                        udtLicence.LicensedSeats = oXNR.Value.ToString
                        ' The list stores the object reference, so any product field that follows
                        ' NumSeats within the same License still changes the entry that was just
                        ' added.
                        udtLicenseArray.Add(udtLicence)
                    End If
                End If
            End While

        Catch e As Exception
            lErrorCode = 7
            strError = e.ToString
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Wraps CEncrypt.DecryptAES and turns any exception into code 7 with the exception text.
    ''' </summary>
    Private Function DecryptLicenseFile(ByVal strInXML As String, ByRef strOutXML As String, ByRef lErrorCode As Long, ByRef strError As String) As Boolean
        Try
            Dim oEncrypt As New CEncrypt
            strOutXML = oEncrypt.DecryptAES(strInXML)
            lErrorCode = 0
            strError = "Success"
            Return True
        Catch e As Exception
            lErrorCode = 7
            strError = e.ToString
            Return False
        End Try
    End Function

    Public ReadOnly Property LicenseFilePath() As String
        Get
            'Local folder can be found easier by using this:
            LicenseFilePath = AppDomain.CurrentDomain.SetupInformation.ApplicationBase
            ' The file name is appended with no separator, so this relies on ApplicationBase
            ' ending in one.
            LicenseFilePath = LicenseFilePath & "DRABEREL12 Service.license"
        End Get
    End Property

    ''' <summary>
    ''' Any exception is treated the same as a missing file. File.Exists itself returns False for
    ''' invalid paths rather than throwing.
    ''' </summary>
    Public ReadOnly Property LicenseFileExists() As Boolean
        Get
            Try
                If File.Exists(Me.LicenseFilePath) Then
                    Return True
                End If
            Catch e As Exception
                'do nothing.. always return false
            End Try

            Return False
        End Get
    End Property

    Private Sub InitializeValidationEventHandler()
        m_strValidationErrors = ""
        m_bValidationErrors = False
    End Sub

    ''' <summary>
    ''' Fires for warnings as well as errors, and each event replaces the previous message.
    ''' </summary>
    Private Sub ValidationEventHandler(ByVal sender As Object, ByVal args As ValidationEventArgs)
        m_strValidationErrors = args.Message
        m_bValidationErrors = True
    End Sub
End Class
