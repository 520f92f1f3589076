Option Strict On
Option Explicit On

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("WoodTRACK.Velvalin.Core.Resources", GetType(Resources).Assembly)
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
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property Sql_WoodTrack_InsertIntoVelvalinLabel() As String
            Get
                Return ResourceManager.GetString("Sql_WoodTrack_InsertIntoVelvalinLabel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Sql_WoodTrack_InsertIntoFinishedGoodDetails() As String
            Get
                Return ResourceManager.GetString("Sql_WoodTrack_InsertIntoFinishedGoodDetails", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Sql_WoodTrack_SelectVelvalinLabelById() As String
            Get
                Return ResourceManager.GetString("Sql_WoodTrack_SelectVelvalinLabelById", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Sql_WoodTrack_SelectVelvalinFGDetailsById() As String
            Get
                Return ResourceManager.GetString("Sql_WoodTrack_SelectVelvalinFGDetailsById", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property GetHighestLabelNum() As String
            Get
                Return ResourceManager.GetString("GetHighestLabelNum", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property GetICList() As String
            Get
                Return ResourceManager.GetString("GetICList", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Sql_WoodTrack_InsertIntoUnitMaster() As String
            Get
                Return ResourceManager.GetString("Sql_WoodTrack_InsertIntoUnitMaster", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Sql_WoodTrack_UpdateUnitMaster() As String
            Get
                Return ResourceManager.GetString("Sql_WoodTrack_UpdateUnitMaster", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WoodTrack_InsertNewVelvalinLabel() As String
            Get
                Return ResourceManager.GetString("WoodTrack_InsertNewVelvalinLabel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WoodTrack_InsertNewVelvalinLabelReturn() As String
            Get
                Return ResourceManager.GetString("WoodTrack_InsertNewVelvalinLabelReturn", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WoodTrack_InsertNewVelvalinLabelError() As String
            Get
                Return ResourceManager.GetString("WoodTrack_InsertNewVelvalinLabelError", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WoodTrack_InsertNewFinishedGoodDetails() As String
            Get
                Return ResourceManager.GetString("WoodTrack_InsertNewFinishedGoodDetails", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WoodTrack_InsertNewFinishedGoodDetailsReturn() As String
            Get
                Return ResourceManager.GetString("WoodTrack_InsertNewFinishedGoodDetailsReturn", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WoodTrack_InsertNewFinishedGoodDetailsError() As String
            Get
                Return ResourceManager.GetString("WoodTrack_InsertNewFinishedGoodDetailsError", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property GetHighestLabelNumError() As String
            Get
                Return ResourceManager.GetString("GetHighestLabelNumError", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property GetFGItemCodeListError() As String
            Get
                Return ResourceManager.GetString("GetFGItemCodeListError", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property InsertNewUnitMaster() As String
            Get
                Return ResourceManager.GetString("InsertNewUnitMaster", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property InsertNewUnitMasterReturn() As String
            Get
                Return ResourceManager.GetString("InsertNewUnitMasterReturn", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property InsertNewUnitMasterError() As String
            Get
                Return ResourceManager.GetString("InsertNewUnitMasterError", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property UpdateUnitMaster() As String
            Get
                Return ResourceManager.GetString("UpdateUnitMaster", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property UpdateUnitMasterReturn() As String
            Get
                Return ResourceManager.GetString("UpdateUnitMasterReturn", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property UpdateUnitMasterError() As String
            Get
                Return ResourceManager.GetString("UpdateUnitMasterError", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
