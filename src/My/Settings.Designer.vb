Option Strict On
Option Explicit On


Namespace My
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "8.0.0.0")>  _
    Partial Friend NotInheritable Class Settings
        Inherits Global.System.Configuration.ApplicationSettingsBase
        
        Private Shared defaultInstance As Settings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New Settings()),Settings)
        
#Region "My.Settings Auto-Save Functionality"
#If _MyType = "WindowsForms" Then
    Private Shared addedHandler As Boolean

    Private Shared addedHandlerLockObject As New Object

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Shared Sub AutoSaveSettings(ByVal sender As Global.System.Object, ByVal e As Global.System.EventArgs)
        If My.Application.SaveMySettingsOnExit Then
            Settings.Default.Save()
        End If
    End Sub
#End If
#End Region
        
        Public Shared ReadOnly Property [Default]() As Settings
            Get
                
#If _MyType = "WindowsForms" Then
               If Not addedHandler Then
                    SyncLock addedHandlerLockObject
                        If Not addedHandler Then
                            AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                            addedHandler = True
                        End If
                    End SyncLock
                End If
#End If
                Return defaultInstance
            End Get
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Hello")>  _
        Public Property testSettingStr() As String
            Get
                Return CType(Me("testSettingStr"),String)
            End Get
            Set
                Me("testSettingStr") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Configuration.SettingsSerializeAsAttribute(Global.System.Configuration.SettingsSerializeAs.Binary)>  _
        Public Property PortSettingParams() As Global.ContinuousShootTest.Define.iPortSettings
            Get
                Dim o = Me("PortSettingParams")
                If (o Is Nothing) Then
                    Return CType(Nothing,Global.ContinuousShootTest.Define.iPortSettings)
                Else
                    Return CType(o,Global.ContinuousShootTest.Define.iPortSettings)
                End If
            End Get
            Set
                Me("PortSettingParams") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Configuration.SettingsSerializeAsAttribute(Global.System.Configuration.SettingsSerializeAs.Binary)>  _
        Public Property ImageSettingParams() As Global.ContinuousShootTest.Define.iImageSettings
            Get
                Dim o = Me("ImageSettingParams")
                If (o Is Nothing) Then
                    Return CType(Nothing,Global.ContinuousShootTest.Define.iImageSettings)
                Else
                    Return CType(o,Global.ContinuousShootTest.Define.iImageSettings)
                End If
            End Get
            Set
                Me("ImageSettingParams") = value
            End Set
        End Property
    End Class
End Namespace
