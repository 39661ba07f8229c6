' Holds one JC, MC or DC measure whose fields mirror a row of Table_Measure and vw_measure, and
' copies BillType, Number and MeasureID into a StatusObj as they are set. Database work is keyed
' either by p_key (MeasureID) or by the type and number pair. Exists and GetInfo read vw_measure,
' while AddMeasure, UpdateMeasure and DeleteMeasure write Table_Measure through
' TestClerksConnString. AddMeasure fills MeasureID after its insert, and Exists loads it from a
' found row; UpdateMeasure needs that ID to be 1 or more. File is separate from the database: it
' moves the document named by InternalName out of TempCopyArea into the file vaults, converting a
' .doc through Word first.
Imports System.Data.SqlClient
Imports EclipseShared.SharedStuff


Public Class JcMcDcObj
    Implements Measure
    ''' <summary>
    ''' Database p_key, 0 until AddMeasure or Exists fills it or a caller sets it; a positive value
    ''' makes Exists and DeleteMeasure search by key instead of by type and number.
    ''' </summary>
    Private _measureID As Integer
    Private _number As Integer
    Private _internalName As String
    ''' <summary>
    ''' Exists loads the three draft numbers, turning NULL into 0, but AddMeasure and UpdateMeasure
    ''' do not write them.
    ''' </summary>
    Private _confDraft As Integer
    Private _hseDraft As Integer
    Private _senDraft As Integer
    Private _description As String
    Private _sSpecial As String
    Private _hSpecial As String
    Private _actionTitle As String
    Private _publicName As String
    Private _measureTitle As String
    Private _reportTitle As String
    Private _billType As String
    ''' <summary>
    ''' Created with the object so the BillType, Number and MeasureID setters always have a
    ''' StatusObj to forward to.
    ''' </summary>
    Private _status As StatusObj = New StatusObj
    ''' <summary>
    ''' The fields from here to _statusText have read-only properties and are filled only by Exists
    ''' from vw_measure.
    ''' </summary>
    Private _packageAcro As String
    Private _companion As String
    Private _GMFilename As String
    Private _actNo As String
    Private _qualifierString As String
    Private _docFilename As String
    Private _htmlFilename As String
    Private _pdfFilename As String
    Private _fullFilename As String
    Private _currentReferral As String
    Private _enteredBy As String
    Private _statusDate As Date
    Private _statusText As String

    Public Property BillType() As String Implements Measure.BillType
        Get
            Return _billType
        End Get
        Set(ByVal Value As String)
            ' Value must equal one entry of SharedStuff.BillTypes under VB string equality; a
            ' rejected value throws and leaves both _billType and the status copy unchanged.
            Dim goodtype As Boolean = False
            Dim typ As String
            For Each typ In EclipseShared.SharedStuff.BillTypes
                If Value = typ Then
                    goodtype = True
                End If
            Next
            If goodtype = True Then
                _billType = Value
                _status.BillType = Value
            Else
                Throw New EclipseShared.InfoSystemException("JcMcDcObj.BillType: invalid type.")
            End If
        End Set
    End Property
    Public Property Number() As Integer Implements Measure.Number
        Get
            Return _number
        End Get
        Set(ByVal Value As Integer)
            ' Number is not range-checked here: AddMeasure, DeleteMeasure and Exists need it above
            ' 0, and GetInfo only needs it nonzero.
            _number = Value
            _status.Number = Value
        End Set
    End Property
    Public ReadOnly Property PackageAcro() As String
        Get
            Return _packageAcro
        End Get
    End Property
    Public ReadOnly Property Companion() As String
        Get
            Return _companion
        End Get
    End Property
    Public ReadOnly Property GmFilename() As String
        Get
            Return _GMFilename
        End Get
    End Property
    Public ReadOnly Property ActNo() As String
        Get
            Return _actNo

        End Get
    End Property
    Public ReadOnly Property QualifierString() As String
        Get
            Return _qualifierString
        End Get
    End Property
    Public ReadOnly Property DocFilename() As String
        Get
            Return _docFilename

        End Get
    End Property

    Public ReadOnly Property HtmlFilename() As String
        Get
            Return _htmlFilename

        End Get
    End Property

    Public ReadOnly Property PdfFilename() As String
        Get
            Return _pdfFilename

        End Get
    End Property

    Public ReadOnly Property FullFilename() As String
        Get
            Return _fullFilename
        End Get
    End Property


    Public ReadOnly Property CurrentReferral() As String
        Get
            Return _currentReferral
        End Get
    End Property

    Public ReadOnly Property EnteredBy() As String
        Get
            Return _enteredBy
        End Get
    End Property

    Public ReadOnly Property StatusDate() As Date
        Get
            Return _statusDate
        End Get
    End Property

    Public ReadOnly Property StatusText() As String
        Get
            Return _statusText

        End Get
    End Property

    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal Value As String)
            _description = Value
        End Set
    End Property

    Public Property PublicName() As String
        Get
            Return (_publicName)
        End Get
        Set(ByVal Value As String)
            _publicName = Value

        End Set
    End Property
    Public Property MeasureTitle() As String
        Get

            Return (_measureTitle)
        End Get
        Set(ByVal Value As String)
            _measureTitle = Value
        End Set
    End Property

    Public Property ReportTitle() As String
        Get
            Return (_reportTitle)
        End Get
        Set(ByVal Value As String)
            _reportTitle = Value
        End Set
    End Property


    ''' <summary>
    ''' Files a JC, MC or DC document from TempCopyArea. A ready .htm or .pdf goes to WebVault (a
    ''' .pdf also to BillInfoVault); a .doc is converted by Word to .htm and .pdf, and the .doc goes
    ''' to EclipseVault, the .pdf and .htm to WebVault, the .pdf and .doc to BillInfoVault.
    ''' </summary>
    Public Overridable Function File() As Boolean Implements LegislativeDocument.File
        ' InternalName keeps the name as given, so the extension is compared upper-cased.
        Dim extension As String = UCase(Right(_internalName, 4))
        Dim outputFilename As String

        ' A ready .htm or .pdf skips Word and goes straight to the vaults, and any error from them
        ' is rewrapped with the filename.
        If extension = ".HTM" Or extension = ".PDF" Then
            Try
                Dim myWebVault As New FileVault.WebVault
                File = myWebVault.AddFile(_internalName)
                ' For a .pdf the returned value is the BillInfoVault result, because it replaces
                ' the WebVault one; the temp copy is then deleted whichever value AddFile
                ' returned.
                If extension = ".PDF" Then
                    Dim billInfoVault As New FileVault.BillInfoVault
                    File = billInfoVault.AddFile(_internalName)
                End If
                My.Computer.FileSystem.DeleteFile(TempCopyArea & _internalName)
            Catch ex As Exception
                Throw New EclipseShared.InfoSystemException("JcMcDcObj.File: error filing " & _internalName & ". " & ex.Message)
            End Try
            Return File
        End If

        ' Only .doc is converted, so any other extension throws before Word is started.
        If extension <> ".DOC" Then _
            Throw New EclipseShared.InfoSystemException("JcMcDcObj.File: cannot file " & _internalName & ", needs to have .doc extension.")

        ' "JC5.DOC" gives "JC5_"; Word's output is filed as that base plus ".htm" and ".pdf".
        outputFilename = Replace(Left(_internalName, Len(_internalName) - 4), " ", "_") & "_"
        ' A hidden Word instance is started for each call; the Finally closes its documents
        ' without saving and quits it, whether or not the conversion succeeded.
        Dim wordApp As New Microsoft.Office.Interop.Word.Application
        Try
            wordApp.Visible = False
            wordApp.Documents.Open(TempCopyArea & _internalName)
            ' Both outputs are written into TempCopyArea beside the source .doc, where the vault
            ' calls below pick them up by name.
            wordApp.ActiveDocument.SaveAs(TempCopyArea & outputFilename, _wdFormatFilteredHTML)
            wordApp.ActiveDocument.ExportAsFixedFormat(TempCopyArea & outputFilename, Microsoft.Office.Interop.Word.WdExportFormat.wdExportFormatPDF)
        Catch ex As Exception
            Throw New EclipseShared.InfoSystemException("JcMcDcObj.File: Word error with " & _internalName & ": " & ex.Message)
        Finally
            wordApp.Documents.Close(False)
            wordApp.Quit()
        End Try

        Try
            Dim eclipseVault As New FileVault.EclipseVault
            ' The .doc goes to EclipseVault first, and its result decides whether the WebVault and
            ' BillInfoVault steps run at all.
            File = eclipseVault.AddFile(_internalName)
            ' A refused .doc keeps the temp copies and returns False.
            If Not File Then Return False
            Dim myWebVault As New FileVault.WebVault
            ' File keeps only the last AddFile result, the BillInfoVault copy of the .doc, so a
            ' refusal by an earlier call in this sequence does not stop it or change the return
            ' value.
            File = myWebVault.AddFile(outputFilename & ".pdf")
            File = myWebVault.AddFile(outputFilename & ".htm")
            Dim billInfoVault As New FileVault.BillInfoVault
            File = billInfoVault.AddFile(outputFilename & ".pdf")
            File = billInfoVault.AddFile(_internalName)
            ' The temp copies are deleted only after every store accepts its file.
            My.Computer.FileSystem.DeleteFile(TempCopyArea & _internalName)
            My.Computer.FileSystem.DeleteFile(TempCopyArea & outputFilename & ".htm")
            My.Computer.FileSystem.DeleteFile(TempCopyArea & outputFilename & ".pdf")
        Catch ex As Exception
            Throw New EclipseShared.InfoSystemException("JcMcDcObj.File: error filing " & _internalName & ". " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Stored unchanged; File takes the extension from the last four characters and builds every
    ''' TempCopyArea path from the full name.
    ''' </summary>
    Public Property InternalName() As String Implements LegislativeDocument.InternalName
        Get
            Return _internalName
        End Get
        Set(ByVal Value As String)
            _internalName = Value
        End Set
    End Property


    ''' <summary>
    ''' Always throws: a JC, MC or DC type gets its own message and any other type a generic one, so
    ''' it never returns a value.
    ''' </summary>
    Public Overridable Function SendMail() As Boolean Implements LegislativeDocument.SendMail
        Select Case _billType
            Case "JC", "MC", "DC"
                Throw New EclipseShared.InfoSystemException("JC, MC, and DC documents currently do not get e-mailed.")
            Case Else
                Throw New EclipseShared.InfoSystemException("JcMcDcObj.SendMail: Document type " & _billType & " currently not supported by e-mail.")
        End Select

    End Function

    Public Property ConfDraft() As Integer Implements Measure.ConfDraft
        Get
            Return _confDraft
        End Get
      Set (value as integer)
        _confDraft =  value
        End Set
    End Property
    Public Property HseDraft() As Integer Implements Measure.HseDraft
        Get
            Return _hseDraft

        End Get
        Set(ByVal Value As Integer)
            _hseDraft = Value

        End Set
    End Property

    Public Property MeasureID() As Integer Implements Measure.MeasureID
        Get
            Return _measureID
        End Get
        Set(ByVal Value As Integer)
            _measureID = Value
            ' Forwarded to the StatusObj, as BillType and Number are.
            _status.MeasureID = Value
        End Set
    End Property

    Public Property SenDraft() As Integer Implements Measure.SenDraft

        Get
            Return _senDraft
        End Get
        Set(ByVal Value As Integer)

            _senDraft = Value
        End Set
    End Property


    Public Property SSpecial() As String

        Get
            Return _sSpecial
        End Get
        Set(ByVal Value As String)

            _sSpecial = Value
        End Set
    End Property

    Public Property HSpecial() As String

        Get
            Return _hSpecial
        End Get
        Set(ByVal Value As String)

            _hSpecial = Value
        End Set
    End Property

    Public Property ActionTitle() As String
        Get
            Return _actionTitle

        End Get

        Set(ByVal Value As String)
            _actionTitle = Value
        End Set
    End Property


    Public Overridable Function AddMeasure() As Boolean
        Dim insertCommandString As String


        ' Both a type and a positive number are required, because the duplicate check and the key
        ' lookup after the insert select by that pair.
        If _number > 0 And _billType <> "" Then
            insertCommandString = "INSERT INTO Table_Measure (type, number, measure_title, report_title, description, s_special, h_special, action_title) VALUES (@_billtype, @_number, @_measureTitle, @_reportTitle, @_description, @_sSpecial, @_hSpecial, @_actionTitle)"
        Else
            Throw New EclipseShared.InfoSystemException("JCMCDCObj.AddMeasure: No valid BillType/Number found")
        End If
        Dim lookUpComStr As String = _
            "SELECT p_key from table_measure where type=@_billtype2 and number=@_number2"

        ' Writes go through TestClerksConnString, while Exists reads vw_measure through
        ' ReportsConnString.
        Dim connection As New SqlConnection(EclipseShared.SharedStuff.TestClerksConnString)

        Dim lookupcommand As SqlCommand = _
                                         New SqlCommand(lookUpComStr, connection)
        lookupcommand.Parameters.AddWithValue("@_billtype2", _billType)
        ' Numbers are passed as strings here and in the other commands of this class.
        lookupcommand.Parameters.AddWithValue("@_number2", _number.ToString)
        Try
            Dim rowCount As Integer
            connection.Open()
            Dim reader As SqlDataReader = lookupcommand.ExecuteReader
            ' An existing row with this type and number aborts with an error rather than returning
            ' False, and the Finally still closes the connection.
            If reader.Read Then
                Throw New EclipseShared.InfoSystemException("JcMcDcObj.AddMeasure: Measure " & _
                       _billType & _number & " already in the database.")

            End If
            ' The connection is closed and then reopened for the insert, and the same command
            ' object is reused, so the lookup parameters stay attached beside the new ones.
            connection.Close()

            lookupcommand.CommandText = insertCommandString
            lookupcommand.Parameters.AddWithValue("@_billtype", _billType)
            lookupcommand.Parameters.AddWithValue("@_number", _number.ToString)
            ' A text field left as Nothing is stored as NULL, which Exists reads back as "".
            lookupcommand.Parameters.AddWithValue("@_measureTitle", If(CObj(_measureTitle), DBNull.Value))
            lookupcommand.Parameters.AddWithValue("@_reportTitle", If(CObj(_reportTitle), DBNull.Value))
            lookupcommand.Parameters.AddWithValue("@_description", If(CObj(_description), DBNull.Value))
            lookupcommand.Parameters.AddWithValue("@_sSpecial", If(CObj(_sSpecial), DBNull.Value))
            lookupcommand.Parameters.AddWithValue("@_hSpecial", If(CObj(_hSpecial), DBNull.Value))
            lookupcommand.Parameters.AddWithValue("@_actionTitle", If(CObj(_actionTitle), DBNull.Value))

            connection.Open()
            rowCount = lookupcommand.ExecuteNonQuery
            connection.Close()
            If rowCount > 0 Then

                ' The new p_key is read back by type and number, which the earlier duplicate check
                ' keeps unique for this insert; the command still carries earlier parameters, so
                ' this query uses new names.
                lookupcommand.CommandText = "SELECT p_key from table_measure where type=@_billtype3 and number=@_number3"
                lookupcommand.Parameters.AddWithValue("@_billtype3", _billType)
                lookupcommand.Parameters.AddWithValue("@_number3", _number.ToString)

                connection.Open()
                ' CInt of the scalar becomes MeasureID so UpdateMeasure can later target the row;
                ' it is stored in the field directly, so the StatusObj's MeasureID is not set
                ' here.
                _measureID = CInt(lookupcommand.ExecuteScalar)
                AddMeasure = True

            Else
                AddMeasure = False
            End If


        Catch ex As Exception

            Throw ex


        Finally
            ' Runs on every path, including the duplicate throw and a failed insert.
            connection.Close()
        End Try


    End Function

    Function DeleteMeasure() As Boolean
        Dim DeleteComStr As String
        Dim useID As Boolean
        ' The key is used only when above 1, and an ID of 0 or 1 falls back to type and number;
        ' Exists, by contrast, accepts any positive ID.
        If _measureID > 1 Then
            DeleteComStr = "DELETE from Table_measure where p_key = @_measureID"
            useID = True
        ElseIf _number > 0 And _billType <> "" Then
            DeleteComStr = "DELETE from table_measure where type = @_billtype and number = @_number"
            useID = False
        Else
            Throw New EclipseShared.InfoSystemException("JCMCDCObj.DeleteMeasure: No valid MeasureID, BillType, or Number found")

        End If

        Dim connection As New SqlConnection(EclipseShared.SharedStuff.TestClerksConnString)
        Dim command As SqlCommand = New SqlCommand(DeleteComStr, connection)
        If useID = True Then
            command.Parameters.AddWithValue("@_measureID", _measureID.ToString)
        Else
            command.Parameters.AddWithValue("@_billtype", _billType)
            command.Parameters.AddWithValue("@_number", _number.ToString)
        End If
        Try
            Dim rowCount As Integer
            connection.Open()
            rowCount = command.ExecuteNonQuery
            ' No matching row returns False rather than throwing.
            If rowCount > 0 Then
                DeleteMeasure = True
            Else
                DeleteMeasure = False
            End If

        Catch ex As Exception
            Throw ex
        Finally
            connection.Close()
        End Try
    End Function

    Public Function Exists() As Boolean
        Dim comStr As String
        Dim useID As Boolean

        Dim CheckExistConnection As New SqlConnection(EclipseShared.SharedStuff.ReportsConnString)
        ' p_key takes priority when positive. Example: MeasureID 0, BillType "JC" and Number 5
        ' select by type and number, and a match then fills MeasureID from p_key.
        If _measureID > 0 Then

            comStr = "SELECT * from vw_measure where p_key = @_measureID"
            useID = True
        ElseIf _number > 0 And _billType <> "" Then

            comStr = "SELECT * from vw_Measure where type = @_billType and number = @_number"
            useID = False
        Else
            Throw New EclipseShared.InfoSystemException("JCMCDCObj.Exists: No valid MeasureID, BillType, or Number found")
        End If

        Dim CheckExistCommand As SqlCommand = New SqlCommand(comStr, CheckExistConnection)
        If useID = True Then
            CheckExistCommand.Parameters.AddWithValue("@_measureID", _measureID.ToString)
        Else
            CheckExistCommand.Parameters.AddWithValue("@_billType", _billType)
            CheckExistCommand.Parameters.AddWithValue("@_number", _number.ToString)
        End If

        Dim reader As SqlDataReader
        Try
            CheckExistConnection.Open()
            reader = CheckExistCommand.ExecuteReader
            If reader.Read Then
                ' Fields are assigned directly, bypassing the setters, so BillType is not
                ' validated and the StatusObj receives none of these values.
                _measureID = CType(reader.Item("p_key"), Integer)
                _number = CType(reader.Item("number"), Integer)
                _billType = reader.Item("type").ToString

                ' ToString on a NULL column gives "", so after a match these text fields hold ""
                ' rather than Nothing.
                _description = reader.Item("description").ToString
                _measureTitle = reader.Item("measure_title").ToString
                _reportTitle = reader.Item("report_title").ToString
                _packageAcro = reader.Item("package_acro").ToString
                _companion = reader.Item("companion").ToString
                _qualifierString = reader.Item("qualifier_string").ToString
                _docFilename = reader.Item("doc_filename").ToString
                _htmlFilename = reader.Item("html_filename").ToString
                _pdfFilename = reader.Item("pdf_filename").ToString
                _fullFilename = reader.Item("full_filename").ToString
                _enteredBy = reader.Item("entered_by").ToString
                _statusDate = CType(reader.Item("status_date"), Date)
                _statusText = reader.Item("status_text").ToString
                ' These columns are checked for DBNull explicitly: strings become "" and draft
                ' numbers 0.
                If IsDBNull(reader.Item("current_referral")) Then
                    _currentReferral = ""
                Else
                    _currentReferral = reader.Item("current_referral").ToString
                End If
                If IsDBNull(reader.Item("act_no")) Then
                    _actNo = ""
                Else
                    _actNo = reader.Item("act_no").ToString
                End If
                If IsDBNull(reader.Item("GM_Filename")) Then
                    _GMFilename = ""
                Else
                    _GMFilename = reader.Item("GM_Filename").ToString
                End If
                ' CInt runs only when a value is present; NULL maps to 0, the same value an unset
                ' Integer field holds.
                If IsDBNull(reader.Item("draft_conf")) Then
                    _confDraft = 0
                Else
                    _confDraft = CInt(reader.Item("draft_conf"))
                End If
                If IsDBNull(reader.Item("draft_hse")) Then
                    _hseDraft = 0
                Else
                    _hseDraft = CInt(reader.Item("draft_hse"))
                End If
                If IsDBNull(reader.Item("draft_sen")) Then
                    _senDraft = 0
                Else
                    _senDraft = CInt(reader.Item("draft_sen"))
                End If
                If IsDBNull(reader.Item("s_special")) Then
                    _sSpecial = ""
                Else
                    _sSpecial = reader.Item("s_special").ToString
                End If
                If IsDBNull(reader.Item("h_special")) Then
                    _hSpecial = ""
                Else
                    _hSpecial = reader.Item("h_special").ToString
                End If
                If IsDBNull(reader.Item("action_title")) Then
                    _actionTitle = ""
                Else
                    _actionTitle = reader.Item("action_title").ToString
                End If

                Return True


            Else
                ' No match leaves every field as it was.
                Return False
            End If
        Catch ex As Exception
            Throw ex
        Finally
            CheckExistConnection.Close()
        End Try

    End Function



    Public Function GetInfo() As DataSet
        Dim typnumstr As String
        Dim useType As Boolean = False
        If _billType <> "" And _number <> 0 Then
            typnumstr = "type=@_billType and number=" & _
                            _number.ToString
            useType = True
        ElseIf _measureID <> 0 Then
            typnumstr = "p_key=" & _measureID
        Else
            Throw New EclipseShared.InfoSystemException("JcMcDcObj.GetInfo: no type/number or measureId is set.")

        End If

        Dim comStr As String = "SELECT * from vw_measure WHERE " & typnumstr
        ' The command is built without a connection and handed to SharedStuff.FillDataSet together
        ' with the name "Info".
        Dim command As New SqlCommand(comStr)
        If useType = True Then
            command.Parameters.AddWithValue("@_billType", _billType)
        End If
        GetInfo = EclipseShared.SharedStuff.FillDataSet(command, "Info")

    End Function

    Public Overridable Function UpdateMeasure() As Boolean


        ' Needs a key of 1 or more; type and number are written as new values, so changing them
        ' renames the row instead of selecting it.
        If _measureID < 1 Then Throw New EclipseShared.InfoSystemException( _
                "JcMcDcObj.UpdateMeasure: Invalid MeasureID.")

        Dim UpdateCommandString As String = _
            "UPDATE Table_Measure SET "

        UpdateCommandString = UpdateCommandString & _
            "type=@_billtype, number=@_number, measure_title=@_measureTitle, report_title=@_reportTitle, " & _
            "description=@_description, s_special=@_sSpecial, h_special=@_hSpecial, action_title=@_actionTitle "

        UpdateCommandString = UpdateCommandString & _
            "WHERE p_key=" & _measureID.ToString

        Dim connection As New SqlConnection(EclipseShared.SharedStuff.TestClerksConnString)
        Dim command As SqlCommand = New SqlCommand(UpdateCommandString, connection)
        command.Parameters.AddWithValue("@_billtype", _billType)
        command.Parameters.AddWithValue("@_number", _number.ToString)
        ' Nothing becomes DBNull, so unset text is written as NULL, while fields loaded by Exists
        ' hold "" and are written back as empty strings.
        command.Parameters.AddWithValue("@_measureTitle", If(CObj(_measureTitle), DBNull.Value))
        command.Parameters.AddWithValue("@_reportTitle", If(CObj(_reportTitle), DBNull.Value))
        command.Parameters.AddWithValue("@_description", If(CObj(_description), DBNull.Value))
        command.Parameters.AddWithValue("@_sSpecial", If(CObj(_sSpecial), DBNull.Value))
        command.Parameters.AddWithValue("@_hSpecial", If(CObj(_hSpecial), DBNull.Value))
        command.Parameters.AddWithValue("@_actionTitle", If(CObj(_actionTitle), DBNull.Value))
        Try
            connection.Open()
            ' True when at least one row changed; there is no Catch, so errors propagate unwrapped
            ' after the Finally closes the connection.
            UpdateMeasure = command.ExecuteNonQuery > 0
        Finally
            connection.Close()
        End Try

    End Function


    ''' <summary>
    ''' Setting Status replaces the object that the BillType, Number and MeasureID setters forward
    ''' to, and earlier values are not copied into it.
    ''' </summary>
    Public Property Status() As StatusObj
        Get
            Status = _status
        End Get

        Set(ByVal Value As StatusObj)
            _status = Value
        End Set
    End Property

End Class
