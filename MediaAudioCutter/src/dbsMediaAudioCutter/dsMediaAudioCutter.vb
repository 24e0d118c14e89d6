Namespace dbsMediaAudioCutter

    ''' <summary>
    ''' Answer of dbRegistrationService.GetRegistrationResult. The service sends the schema inline,
    ''' then the rows as a diffgram; the table is created here so the diffgram rows land in it as
    ''' typed rows.
    ''' </summary>
    <Serializable(), System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class dsMediaAudioCutter_RegistrationResult
        Inherits DataSet

        ''' <summary>
        ''' The only table of the set. The constructor creates it and adds it to Tables, and the
        ''' property below returns this same instance, so rows loaded into the set are read through
        ''' it.
        ''' </summary>
        Private m_tblResult As mediaaudiocutter_registrationresultDataTable

        Public Sub New()
            ' The set name, the table name and the three column names and types agree with the
            ' answer built by Refusal in Program.vb. The row properties below read the columns by
            ' these names, so the two sides must change together.
            MyBase.New("dsMediaAudioCutter_RegistrationResult")
            m_tblResult = New mediaaudiocutter_registrationresultDataTable()
            Me.Tables.Add(m_tblResult)
        End Sub

        Public ReadOnly Property mediaaudiocutter_registrationresult() As mediaaudiocutter_registrationresultDataTable
            Get
                Return m_tblResult
            End Get
        End Property

        Public Class mediaaudiocutter_registrationresultDataTable
            Inherits DataTable

            Public Sub New()
                MyBase.New("mediaaudiocutter_registrationresult")
                Me.Columns.Add("is_registration_successful", GetType(Boolean))
                Me.Columns.Add("registration_code", GetType(String))
                Me.Columns.Add("remarks", GetType(String))
            End Sub

            ''' <summary>
            ''' The cast only succeeds because the two overrides below make the table build every
            ''' row as this type. An index outside Rows throws from Rows itself.
            ''' </summary>
            Default Public ReadOnly Property Item(ByVal index As Integer) As mediaaudiocutter_registrationresultRow
                Get
                    Return CType(Me.Rows(index), mediaaudiocutter_registrationresultRow)
                End Get
            End Property

            ''' <summary>
            ''' Each row the table creates, including rows read from the service's answer, goes
            ''' through here, which is what makes the cast in Item safe.
            ''' </summary>
            Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
                Return New mediaaudiocutter_registrationresultRow(builder)
            End Function

            ''' <summary>
            ''' Reports the same type NewRowFromBuilder builds. Keep the two in step.
            ''' </summary>
            Protected Overrides Function GetRowType() As System.Type
                Return GetType(mediaaudiocutter_registrationresultRow)
            End Function
        End Class

        Public Class mediaaudiocutter_registrationresultRow
            Inherits DataRow

            ''' <summary>
            ''' Friend, so rows come only from the table through its builder.
            ''' </summary>
            Friend Sub New(ByVal builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

            Public ReadOnly Property is_registration_successful() As Boolean
                Get
                    ' CType of a DBNull value throws InvalidCastException, so a row without a
                    ' value fails when read, not when loaded.
                    Return CType(Me("is_registration_successful"), Boolean)
                End Get
            End Property

            Public ReadOnly Property registration_code() As String
                Get
                    ' DBNull.ToString() gives "", so a missing code reads as an empty string
                    ' rather than Nothing. That is what ServiceTests compares against.
                    Return Me("registration_code").ToString()
                End Get
            End Property

            Public ReadOnly Property remarks() As String
                Get
                    ' A null remark becomes "" in the same way.
                    Return Me("remarks").ToString()
                End Get
            End Property
        End Class
    End Class

    ''' <summary>
    ''' Answer of dbDMService.GetDMUploadByFileId: the upload's table as the service sends it.
    ''' </summary>
    <Serializable(), System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class dsMediaAudioCutter_DMUpload
        Inherits DataSet
    End Class

End Namespace
