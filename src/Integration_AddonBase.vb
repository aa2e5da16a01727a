Imports Integration_Enums

Namespace Global.Integration_AddonBase

    ''' <summary>
    ''' Connects to the client that started the add-on and to the company it has open, and hands the
    ''' client's events to the handlers that the add-on overrides.
    ''' </summary>
    Public MustInherit Class SBO_AddOn
        Protected m_SBO_Application As SAPbouiCOM.Application
        Private m_SBO_Company As SAPbobsCOM.Company
        ''' <summary>
        ''' The add-on's open form wrappers; each SBO_Form adds itself.
        ''' </summary>
        Public col_SBOFormsOpened As New List(Of SBO_Form)
        Public mst_FormUIDModal As String
        Public BlockEvents As Boolean

        ''' <summary>
        ''' Where the client can't be reached, SBO_Application stays Nothing.
        ''' </summary>
        Public Sub New(ByVal StartUpPath As String, ByVal AddonName As String)
            ' The client passes its connection string as the first argument.
            Dim args As String() = Environment.GetCommandLineArgs()
            If args.Length < 2 Then Exit Sub
            Try
                Dim oGuiApi As New SAPbouiCOM.SboGuiApi
                oGuiApi.Connect(args(1))
                m_SBO_Application = oGuiApi.GetApplication()
            Catch ex As Exception
                m_SBO_Application = Nothing
                Exit Sub
            End Try
            ConnectToSBO()
            AddHandler m_SBO_Application.ItemEvent, AddressOf Handle_SBO_ItemEvent
            AddHandler m_SBO_Application.MenuEvent, AddressOf Handle_SBO_MenuEvent
            AddHandler m_SBO_Application.AppEvent, AddressOf Handle_SBO_AppEvent
            AddHandler m_SBO_Application.FormDataEvent, AddressOf Handle_SBO_FormDataEvent
            AddHandler m_SBO_Application.StatusBarEvent, AddressOf SBO_Application_StatusBarEvent
        End Sub

        Public ReadOnly Property SBO_Application As SAPbouiCOM.Application
            Get
                Return m_SBO_Application
            End Get
        End Property

        Public ReadOnly Property SBO_Company As SAPbobsCOM.Company
            Get
                Return m_SBO_Company
            End Get
        End Property

        ''' <summary>
        ''' Takes the DI company from the client; False when it gives none.
        ''' </summary>
        Public Function ConnectToSBO() As Boolean
            Try
                m_SBO_Company = m_SBO_Application.Company.GetDICompany()
            Catch ex As Exception
                m_SBO_Company = Nothing
            End Try
            Return Not IsNothing(m_SBO_Company)
        End Function

        Public MustOverride Sub Handle_SBO_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Public MustOverride Sub Handle_SBO_MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Public MustOverride Sub Handle_SBO_AppEvent(ByVal EventType As SAPbouiCOM.BoAppEventTypes)
        Public MustOverride Sub Handle_SBO_FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Public MustOverride Sub SBO_Application_StatusBarEvent(ByVal Text As String, ByVal MessageType As SAPbouiCOM.BoStatusBarMessageType)
    End Class

    ''' <summary>
    ''' Wraps one client form for the add-on, which routes that form's events to it.
    ''' </summary>
    Public MustInherit Class SBO_Form
        Protected m_SBO_Form As SAPbouiCOM.Form
        Private ReadOnly m_ParentAddon As SBO_AddOn
        Private ReadOnly mst_FormUID As String

        ''' <summary>
        ''' Binds to the client's open form with the UniqueID given, or to Nothing when there is
        ''' none, and joins the add-on's open forms.
        ''' </summary>
        Public Sub New(ByRef puc_ParentAddon As SBO_AddOn, ByVal pen_LoadType As enSBO_LoadFormTypes, ByVal pst_FormType As String, ByVal pst_XmlFile As String, ByVal pst_FormUID As String, ByVal pst_MenuUID As String)
            m_ParentAddon = puc_ParentAddon
            mst_FormUID = pst_FormUID
            Try
                m_SBO_Form = SBO_Application.Forms.Item(pst_FormUID)
            Catch ex As Exception
                m_SBO_Form = Nothing
            End Try
            m_ParentAddon.col_SBOFormsOpened.Add(Me)
        End Sub

        Public ReadOnly Property UniqueID As String
            Get
                Return mst_FormUID
            End Get
        End Property

        Public ReadOnly Property SBO_Application As SAPbouiCOM.Application
            Get
                Return m_ParentAddon.SBO_Application
            End Get
        End Property

        Public ReadOnly Property SBO_Company As SAPbobsCOM.Company
            Get
                Return m_ParentAddon.SBO_Company
            End Get
        End Property

        Public Function FormItem(ByVal pst_ItemUID As String) As SAPbouiCOM.Item
            Return m_SBO_Form.Items.Item(pst_ItemUID)
        End Function

        Public Function FormText(ByVal pst_ItemUID As String) As SAPbouiCOM.EditText
            Return FormItem(pst_ItemUID).Specific
        End Function

        Public Function FormCombo(ByVal pst_ItemUID As String) As SAPbouiCOM.ComboBox
            Return FormItem(pst_ItemUID).Specific
        End Function

        Public Function FormCellEdit(ByVal pst_MatrixUID As String, ByVal pst_ColumnUID As String, ByVal pin_Row As Integer) As SAPbouiCOM.EditText
            Dim oMatrix As SAPbouiCOM.Matrix = FormItem(pst_MatrixUID).Specific
            Return oMatrix.Columns.Item(pst_ColumnUID).Cells.Item(pin_Row).Specific
        End Function

        Public MustOverride Sub HANDLE_FORM_EVENTS(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Public MustOverride Sub HANDLE_FORMDATA_EVENTS(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Public MustOverride Sub HANDLE_MENU_EVENTS(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Public MustOverride Function ModalFormEventAllowed(ByRef pVal As SAPbouiCOM.MenuEvent) As Boolean
        Public MustOverride Sub SBO_Application_StatusBarEvent(ByVal Text As String, ByVal MessageType As SAPbouiCOM.BoStatusBarMessageType)
    End Class

End Namespace
