Imports TalsaRen

Namespace GUI_Core


    ''' <summary>
    ''' Read-only display strings looked up by key. Each getter calls v1Strings on every read and
    ''' this class keeps no copy.
    ''' </summary>
    Public Class AppCoreSettings


#Region "Glocal - Properties - All"

        ' These properties should be retrieved from the DB

#Region "Alphas"
        ''' <summary>
        ''' The key passed matches the property name. Keep the two equal when adding a property.
        ''' </summary>
        Public Shared ReadOnly Property GrowlSIPErr As String
            Get
                Return v1Strings.GetV1String("GrowlSIPErr")
            End Get
        End Property

        Public Shared ReadOnly Property GrowlModifyMediaHeader As String
            Get
                Return v1Strings.GetV1String("GrowlModifyMediaHeader")
            End Get
        End Property

        Public Shared ReadOnly Property GrowlModifyMediaBody As String
            Get
                Return v1Strings.GetV1String("GrowlModifyMediaBody")
            End Get
        End Property

        Public Shared ReadOnly Property CsvNotExistMessage As String
            Get
                Return v1Strings.GetV1String("CsvNotExistMessage")
            End Get
        End Property

        Public Shared ReadOnly Property GlobalOptOutHeader As String
            Get
                Return v1Strings.GetV1String("GlobalOptOutHeader")
            End Get
        End Property

        Public Shared ReadOnly Property GlobalOptOutBody As String
            Get
                Return v1Strings.GetV1String("GlobalOptOutBody")
            End Get
        End Property

        Public Shared ReadOnly Property GlobalOptInBody As String
            Get
                Return v1Strings.GetV1String("GlobalOptInBody")
            End Get
        End Property

#End Region

#Region "Zeta"

#End Region

#End Region

#Region "Local - Properties - All - Overrides"

        ' Use this for properites that come from the DB but may have local overrides
        ' Use this for properites that are specic to and or stored locally.


#End Region


#Region "Public Functions"




#End Region


    End Class
End Namespace
