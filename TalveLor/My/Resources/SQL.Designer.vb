Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")> _
    Friend Class SQL

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("TalveLor.SQL", GetType(SQL).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property AddASection() As String
            Get
                Return ResourceManager.GetString("AddASection", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AddToDAIMList() As String
            Get
                Return ResourceManager.GetString("AddToDAIMList", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BriefTemplates() As String
            Get
                Return ResourceManager.GetString("BriefTemplates", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BriefTemplateSections() As String
            Get
                Return ResourceManager.GetString("BriefTemplateSections", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CaseBriefs() As String
            Get
                Return ResourceManager.GetString("CaseBriefs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CheckBDIMDocColumn() As String
            Get
                Return ResourceManager.GetString("CheckBDIMDocColumn", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CheckBriefTemplate() As String
            Get
                Return ResourceManager.GetString("CheckBriefTemplate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CheckMapField() As String
            Get
                Return ResourceManager.GetString("CheckMapField", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CheckSQLExistence() As String
            Get
                Return ResourceManager.GetString("CheckSQLExistence", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ClearDAIMList() As String
            Get
                Return ResourceManager.GetString("ClearDAIMList", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateProcedureDocIM() As String
            Get
                Return ResourceManager.GetString("CreateProcedureDocIM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateTableDAIMList() As String
            Get
                Return ResourceManager.GetString("CreateTableDAIMList", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateTableIManage() As String
            Get
                Return ResourceManager.GetString("CreateTableIManage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreateTableIManageCfg() As String
            Get
                Return ResourceManager.GetString("CreateTableIManageCfg", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DeleteBrief() As String
            Get
                Return ResourceManager.GetString("DeleteBrief", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DeleteBriefTemplate() As String
            Get
                Return ResourceManager.GetString("DeleteBriefTemplate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DeleteSection() As String
            Get
                Return ResourceManager.GetString("DeleteSection", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DocumentsNotInBrief() As String
            Get
                Return ResourceManager.GetString("DocumentsNotInBrief", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GenerateBrief() As String
            Get
                Return ResourceManager.GetString("GenerateBrief", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetBriefSections() As String
            Get
                Return ResourceManager.GetString("GetBriefSections", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetClientFolder() As String
            Get
                Return ResourceManager.GetString("GetClientFolder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetControl() As String
            Get
                Return ResourceManager.GetString("GetControl", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetDocumentsPage() As String
            Get
                Return ResourceManager.GetString("GetDocumentsPage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetFileLocations() As String
            Get
                Return ResourceManager.GetString("GetFileLocations", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetIManageActivation() As String
            Get
                Return ResourceManager.GetString("GetIManageActivation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetIManageCfg() As String
            Get
                Return ResourceManager.GetString("GetIManageCfg", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetIMReference() As String
            Get
                Return ResourceManager.GetString("GetIMReference", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetEvlavelDocumentClasses() As String
            Get
                Return ResourceManager.GetString("GetEvlavelDocumentClasses", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetLogon() As String
            Get
                Return ResourceManager.GetString("GetLogon", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetSubjectLine() As String
            Get
                Return ResourceManager.GetString("GetSubjectLine", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ListAllBriefTemplates() As String
            Get
                Return ResourceManager.GetString("ListAllBriefTemplates", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MatterTyping() As String
            Get
                Return ResourceManager.GetString("MatterTyping", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MoveBriefDocuments() As String
            Get
                Return ResourceManager.GetString("MoveBriefDocuments", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MoveBriefDocumentWithinSection() As String
            Get
                Return ResourceManager.GetString("MoveBriefDocumentWithinSection", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MoveSectionBottom() As String
            Get
                Return ResourceManager.GetString("MoveSectionBottom", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MoveSectionDown() As String
            Get
                Return ResourceManager.GetString("MoveSectionDown", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MoveSectionTop() As String
            Get
                Return ResourceManager.GetString("MoveSectionTop", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MoveSectionUp() As String
            Get
                Return ResourceManager.GetString("MoveSectionUp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ReorderAllBriefDocuments() As String
            Get
                Return ResourceManager.GetString("ReorderAllBriefDocuments", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SaveBriefTemplate() As String
            Get
                Return ResourceManager.GetString("SaveBriefTemplate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SectionDocuments() As String
            Get
                Return ResourceManager.GetString("SectionDocuments", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SetIManageActivation() As String
            Get
                Return ResourceManager.GetString("SetIManageActivation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SetImanageCfg() As String
            Get
                Return ResourceManager.GetString("SetImanageCfg", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ToggleBriefLock() As String
            Get
                Return ResourceManager.GetString("ToggleBriefLock", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ToggleSectionType() As String
            Get
                Return ResourceManager.GetString("ToggleSectionType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UpdateBriefDocumentDate() As String
            Get
                Return ResourceManager.GetString("UpdateBriefDocumentDate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UpdateBriefDocumentName() As String
            Get
                Return ResourceManager.GetString("UpdateBriefDocumentName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UpdateBriefSectionName() As String
            Get
                Return ResourceManager.GetString("UpdateBriefSectionName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UpdateBriefSettings() As String
            Get
                Return ResourceManager.GetString("UpdateBriefSettings", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UpdateDocumentClass() As String
            Get
                Return ResourceManager.GetString("UpdateDocumentClass", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
