Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("DENKIWBM.DenkiWimBomManager.Resources", GetType(Resources).Assembly)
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
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property CannotGetBomDatabase() As String
            Get
                Return ResourceManager.GetString("CannotGetBomDatabase", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property InitializeError() As String
            Get
                Return ResourceManager.GetString("InitializeError", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NoSupportDatabase() As String
            Get
                Return ResourceManager.GetString("NoSupportDatabase", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NoWinDatabaseFilePath() As String
            Get
                Return ResourceManager.GetString("NoWinDatabaseFilePath", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property OdbcError() As String
            Get
                Return ResourceManager.GetString("OdbcError", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WimBOMError() As String
            Get
                Return ResourceManager.GetString("WimBOMError", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WimBOMTaskNameClear() As String
            Get
                Return ResourceManager.GetString("WimBOMTaskNameClear", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WimBOMTaskNameInsert() As String
            Get
                Return ResourceManager.GetString("WimBOMTaskNameInsert", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WimErrorBOM() As String
            Get
                Return ResourceManager.GetString("WimErrorBOM", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WimExecutingFlagIsOn() As String
            Get
                Return ResourceManager.GetString("WimExecutingFlagIsOn", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WimFinishedBOM() As String
            Get
                Return ResourceManager.GetString("WimFinishedBOM", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WimProcessingBOM() As String
            Get
                Return ResourceManager.GetString("WimProcessingBOM", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WimWaitExecuteFlagTimeout() As String
            Get
                Return ResourceManager.GetString("WimWaitExecuteFlagTimeout", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WinDatabaseFileNoExist() As String
            Get
                Return ResourceManager.GetString("WinDatabaseFileNoExist", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
