Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  Clase de recurso fuertemente tipado, para buscar cadenas traducidas, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Devuelve la instancia de ResourceManager almacenada en caché utilizada por esta clase.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("OBRIVIA.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Reemplaza la propiedad CurrentUICulture del subproceso actual para todas las
        '''  búsquedas de recursos mediante esta clase de recurso fuertemente tipado.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend ReadOnly Property ActionLoad() As String
            Get
                Return ResourceManager.GetString("ActionLoad", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ActionLoadFavorites() As String
            Get
                Return ResourceManager.GetString("ActionLoadFavorites", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ActionOpen() As String
            Get
                Return ResourceManager.GetString("ActionOpen", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CSCErrorLoadingMenu() As String
            Get
                Return ResourceManager.GetString("CSCErrorLoadingMenu", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CSCErrorLoadingSearch() As String
            Get
                Return ResourceManager.GetString("CSCErrorLoadingSearch", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CSCErrorLoadingPropertyConfig() As String
            Get
                Return ResourceManager.GetString("CSCErrorLoadingPropertyConfig", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DBGetUserPreferences() As String
            Get
                Return ResourceManager.GetString("DBGetUserPreferences", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DBGetWalkthroughList() As String
            Get
                Return ResourceManager.GetString("DBGetWalkthroughList", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ActionRead() As String
            Get
                Return ResourceManager.GetString("ActionRead", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ErrorGettingFavorites() As String
            Get
                Return ResourceManager.GetString("ErrorGettingFavorites", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ErrorGettingProperty() As String
            Get
                Return ResourceManager.GetString("ErrorGettingProperty", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ErrorGettingTemplateDT() As String
            Get
                Return ResourceManager.GetString("ErrorGettingTemplateDT", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ErrorInsertingFavorites() As String
            Get
                Return ResourceManager.GetString("ErrorInsertingFavorites", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ErrorModuleDataset() As String
            Get
                Return ResourceManager.GetString("ErrorModuleDataset", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property InvalidModuleDefinition() As String
            Get
                Return ResourceManager.GetString("InvalidModuleDefinition", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property List() As String
            Get
                Return ResourceManager.GetString("List", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property List_GetList() As String
            Get
                Return ResourceManager.GetString("List_GetList", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property List_GetPresets() As String
            Get
                Return ResourceManager.GetString("List_GetPresets", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property List_GetTemplateDataTable() As String
            Get
                Return ResourceManager.GetString("List_GetTemplateDataTable", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property List_LoadSearches() As String
            Get
                Return ResourceManager.GetString("List_LoadSearches", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Menu() As String
            Get
                Return ResourceManager.GetString("Menu", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property MenuList() As String
            Get
                Return ResourceManager.GetString("MenuList", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ModuleMustSpecifyConnString() As String
            Get
                Return ResourceManager.GetString("ModuleMustSpecifyConnString", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Page() As String
            Get
                Return ResourceManager.GetString("Page", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property PropertyNameSpace() As String
            Get
                Return ResourceManager.GetString("PropertyNameSpace", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SetTableDataKeys() As String
            Get
                Return ResourceManager.GetString("SetTableDataKeys", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Walkthrough() As String
            Get
                Return ResourceManager.GetString("Walkthrough", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
