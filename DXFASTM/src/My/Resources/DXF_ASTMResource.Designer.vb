Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class DXF_ASTMResource
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("DXF_ASTM.DXF_ASTMResource", GetType(DXF_ASTMResource).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend Shared ReadOnly Property msg0001() As String
            Get
                Return ResourceManager.GetString("msg0001", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0002() As String
            Get
                Return ResourceManager.GetString("msg0002", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0003() As String
            Get
                Return ResourceManager.GetString("msg0003", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0004() As String
            Get
                Return ResourceManager.GetString("msg0004", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0005() As String
            Get
                Return ResourceManager.GetString("msg0005", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0006() As String
            Get
                Return ResourceManager.GetString("msg0006", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0007() As String
            Get
                Return ResourceManager.GetString("msg0007", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0008() As String
            Get
                Return ResourceManager.GetString("msg0008", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0009() As String
            Get
                Return ResourceManager.GetString("msg0009", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0010() As String
            Get
                Return ResourceManager.GetString("msg0010", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0011() As String
            Get
                Return ResourceManager.GetString("msg0011", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0012() As String
            Get
                Return ResourceManager.GetString("msg0012", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0013() As String
            Get
                Return ResourceManager.GetString("msg0013", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0014() As String
            Get
                Return ResourceManager.GetString("msg0014", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0015() As String
            Get
                Return ResourceManager.GetString("msg0015", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0016() As String
            Get
                Return ResourceManager.GetString("msg0016", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0017() As String
            Get
                Return ResourceManager.GetString("msg0017", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0018() As String
            Get
                Return ResourceManager.GetString("msg0018", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0019() As String
            Get
                Return ResourceManager.GetString("msg0019", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0020() As String
            Get
                Return ResourceManager.GetString("msg0020", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0021() As String
            Get
                Return ResourceManager.GetString("msg0021", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0022() As String
            Get
                Return ResourceManager.GetString("msg0022", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0023() As String
            Get
                Return ResourceManager.GetString("msg0023", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0024() As String
            Get
                Return ResourceManager.GetString("msg0024", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0025() As String
            Get
                Return ResourceManager.GetString("msg0025", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0026() As String
            Get
                Return ResourceManager.GetString("msg0026", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0027() As String
            Get
                Return ResourceManager.GetString("msg0027", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0028() As String
            Get
                Return ResourceManager.GetString("msg0028", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0029() As String
            Get
                Return ResourceManager.GetString("msg0029", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0030() As String
            Get
                Return ResourceManager.GetString("msg0030", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0031() As String
            Get
                Return ResourceManager.GetString("msg0031", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0032() As String
            Get
                Return ResourceManager.GetString("msg0032", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0033() As String
            Get
                Return ResourceManager.GetString("msg0033", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0034() As String
            Get
                Return ResourceManager.GetString("msg0034", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0035() As String
            Get
                Return ResourceManager.GetString("msg0035", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0036() As String
            Get
                Return ResourceManager.GetString("msg0036", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0037() As String
            Get
                Return ResourceManager.GetString("msg0037", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0038() As String
            Get
                Return ResourceManager.GetString("msg0038", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0039() As String
            Get
                Return ResourceManager.GetString("msg0039", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0040() As String
            Get
                Return ResourceManager.GetString("msg0040", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0041() As String
            Get
                Return ResourceManager.GetString("msg0041", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0042() As String
            Get
                Return ResourceManager.GetString("msg0042", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0043() As String
            Get
                Return ResourceManager.GetString("msg0043", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0044() As String
            Get
                Return ResourceManager.GetString("msg0044", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0045() As String
            Get
                Return ResourceManager.GetString("msg0045", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0046() As String
            Get
                Return ResourceManager.GetString("msg0046", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0047() As String
            Get
                Return ResourceManager.GetString("msg0047", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0048() As String
            Get
                Return ResourceManager.GetString("msg0048", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0049() As String
            Get
                Return ResourceManager.GetString("msg0049", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0050() As String
            Get
                Return ResourceManager.GetString("msg0050", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0051() As String
            Get
                Return ResourceManager.GetString("msg0051", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0052() As String
            Get
                Return ResourceManager.GetString("msg0052", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0053() As String
            Get
                Return ResourceManager.GetString("msg0053", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0054() As String
            Get
                Return ResourceManager.GetString("msg0054", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0055() As String
            Get
                Return ResourceManager.GetString("msg0055", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0056() As String
            Get
                Return ResourceManager.GetString("msg0056", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0057() As String
            Get
                Return ResourceManager.GetString("msg0057", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0058() As String
            Get
                Return ResourceManager.GetString("msg0058", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property msg0059() As String
            Get
                Return ResourceManager.GetString("msg0059", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property txt0001() As String
            Get
                Return ResourceManager.GetString("txt0001", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
