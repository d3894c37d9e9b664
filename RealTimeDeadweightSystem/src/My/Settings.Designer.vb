Option Strict On
Option Explicit On


Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "9.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Partial Public NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

#Region "My.Settings Auto-Save Functionality"
#If _MyType = "WindowsForms" Then
        Private Shared addedHandler As Boolean

        Private Shared addedHandlerLockObject As New Object

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Private Shared Sub AutoSaveSettings(ByVal sender As Global.System.Object, ByVal e As Global.System.EventArgs)
            If My.Application.SaveMySettingsOnExit Then
                My.Settings.Save()
            End If
        End Sub
#End If
#End Region

        Public Shared ReadOnly Property [Default]() As MySettings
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

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property myCompany() As String
            Get
                Return CType(Me("myCompany"), String)
            End Get
            Set(ByVal value As String)
                Me("myCompany") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property myTechnician() As String
            Get
                Return CType(Me("myTechnician"), String)
            End Get
            Set(ByVal value As String)
                Me("myTechnician") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property myComPort() As String
            Get
                Return CType(Me("myComPort"), String)
            End Get
            Set(ByVal value As String)
                Me("myComPort") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property mySavePath() As String
            Get
                Return CType(Me("mySavePath"), String)
            End Get
            Set(ByVal value As String)
                Me("mySavePath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property myChartAP() As Boolean
            Get
                Return CType(Me("myChartAP"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("myChartAP") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public Property myChartALabel() As Integer
            Get
                Return CType(Me("myChartALabel"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("myChartALabel") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property myCustomALabel() As String
            Get
                Return CType(Me("myCustomALabel"), String)
            End Get
            Set(ByVal value As String)
                Me("myCustomALabel") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property myChartBP() As Boolean
            Get
                Return CType(Me("myChartBP"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("myChartBP") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public Property myChartBLabel() As Integer
            Get
                Return CType(Me("myChartBLabel"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("myChartBLabel") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property myCustomBLabel() As String
            Get
                Return CType(Me("myCustomBLabel"), String)
            End Get
            Set(ByVal value As String)
                Me("myCustomBLabel") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property myDualTransducer() As Boolean
            Get
                Return CType(Me("myDualTransducer"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("myDualTransducer") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property mySingleChart() As Boolean
            Get
                Return CType(Me("mySingleChart"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("mySingleChart") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("120")>  _
        Public Property myPanID1() As String
            Get
                Return CType(Me("myPanID1"), String)
            End Get
            Set(ByVal value As String)
                Me("myPanID1") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property myDLAddress1() As String
            Get
                Return CType(Me("myDLAddress1"), String)
            End Get
            Set(ByVal value As String)
                Me("myDLAddress1") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property myDLAddress2() As String
            Get
                Return CType(Me("myDLAddress2"), String)
            End Get
            Set(ByVal value As String)
                Me("myDLAddress2") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property myWellName() As String
            Get
                Return CType(Me("myWellName"), String)
            End Get
            Set(ByVal value As String)
                Me("myWellName") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property myWellLocation() As String
            Get
                Return CType(Me("myWellLocation"), String)
            End Get
            Set(ByVal value As String)
                Me("myWellLocation") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property myWellLicense() As String
            Get
                Return CType(Me("myWellLicense"), String)
            End Get
            Set(ByVal value As String)
                Me("myWellLicense") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property myField() As String
            Get
                Return CType(Me("myField"), String)
            End Get
            Set(ByVal value As String)
                Me("myField") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property myPool() As String
            Get
                Return CType(Me("myPool"), String)
            End Get
            Set(ByVal value As String)
                Me("myPool") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property myKBElevation() As String
            Get
                Return CType(Me("myKBElevation"), String)
            End Get
            Set(ByVal value As String)
                Me("myKBElevation") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property myCFElevation() As String
            Get
                Return CType(Me("myCFElevation"), String)
            End Get
            Set(ByVal value As String)
                Me("myCFElevation") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property myComments() As String
            Get
                Return CType(Me("myComments"), String)
            End Get
            Set(ByVal value As String)
                Me("myComments") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("4")>  _
        Public Property mySampleIndex() As Integer
            Get
                Return CType(Me("mySampleIndex"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("mySampleIndex") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property myForceZero() As Boolean
            Get
                Return CType(Me("myForceZero"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("myForceZero") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property myPanID2() As String
            Get
                Return CType(Me("myPanID2"), String)
            End Get
            Set(ByVal value As String)
                Me("myPanID2") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("2")>  _
        Public Property myNumUnits() As UShort
            Get
                Return CType(Me("myNumUnits"), UShort)
            End Get
            Set(ByVal value As UShort)
                Me("myNumUnits") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property myUnit1Channel() As Integer
            Get
                Return CType(Me("myUnit1Channel"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("myUnit1Channel") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property myUnit2Channel() As Integer
            Get
                Return CType(Me("myUnit2Channel"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("myUnit2Channel") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("1800")>  _
        Public Property mySampleWindow() As Integer
            Get
                Return CType(Me("mySampleWindow"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("mySampleWindow") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("30")>  _
        Public Property myZoomWindow() As Integer
            Get
                Return CType(Me("myZoomWindow"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("myZoomWindow") = value
            End Set
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0013A200")>  _
        Public ReadOnly Property myDHAddress1() As String
            Get
                Return CType(Me("myDHAddress1"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0013A200")>  _
        Public ReadOnly Property myDHAddress2() As String
            Get
                Return CType(Me("myDHAddress2"), String)
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0, 0, 192")>  _
        Public Property myPressAColor() As Global.System.Drawing.Color
            Get
                Return CType(Me("myPressAColor"), Global.System.Drawing.Color)
            End Get
            Set(ByVal value As Global.System.Drawing.Color)
                Me("myPressAColor") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0, 192, 0")>  _
        Public Property myPressBColor() As Global.System.Drawing.Color
            Get
                Return CType(Me("myPressBColor"), Global.System.Drawing.Color)
            End Get
            Set(ByVal value As Global.System.Drawing.Color)
                Me("myPressBColor") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("Yellow")>  _
        Public Property myTempBColor() As Global.System.Drawing.Color
            Get
                Return CType(Me("myTempBColor"), Global.System.Drawing.Color)
            End Get
            Set(ByVal value As Global.System.Drawing.Color)
                Me("myTempBColor") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("Red")>  _
        Public Property myTempAColor() As Global.System.Drawing.Color
            Get
                Return CType(Me("myTempAColor"), Global.System.Drawing.Color)
            End Get
            Set(ByVal value As Global.System.Drawing.Color)
                Me("myTempAColor") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property myLinkWindowScaling() As Boolean
            Get
                Return CType(Me("myLinkWindowScaling"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("myLinkWindowScaling") = value
            End Set
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("6.894757")>  _
        Public ReadOnly Property myPSI() As Double
            Get
                Return CType(Me("myPSI"), Double)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public ReadOnly Property myKPA() As Double
            Get
                Return CType(Me("myKPA"), Double)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("100")>  _
        Public ReadOnly Property myBAR() As UShort
            Get
                Return CType(Me("myBAR"), UShort)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public ReadOnly Property myGauge() As Double
            Get
                Return CType(Me("myGauge"), Double)
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property myPressIndex() As UShort
            Get
                Return CType(Me("myPressIndex"), UShort)
            End Get
            Set(ByVal value As UShort)
                Me("myPressIndex") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("2")>  _
        Public Property myDecIndex() As UShort
            Get
                Return CType(Me("myDecIndex"), UShort)
            End Get
            Set(ByVal value As UShort)
                Me("myDecIndex") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("97")>  _
        Public Property myAbsolute() As Decimal
            Get
                Return CType(Me("myAbsolute"), Decimal)
            End Get
            Set(ByVal value As Decimal)
                Me("myAbsolute") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property mynudTest() As Decimal
            Get
                Return CType(Me("mynudTest"), Decimal)
            End Get
            Set(ByVal value As Decimal)
                Me("mynudTest") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property myTestListValue() As Integer
            Get
                Return CType(Me("myTestListValue"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("myTestListValue") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("4")>  _
        Public Property myReportSampleIndex() As UShort
            Get
                Return CType(Me("myReportSampleIndex"), UShort)
            End Get
            Set(ByVal value As UShort)
                Me("myReportSampleIndex") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property myReportPressureIndex() As UShort
            Get
                Return CType(Me("myReportPressureIndex"), UShort)
            End Get
            Set(ByVal value As UShort)
                Me("myReportPressureIndex") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("2")>  _
        Public Property myReportDecimalIndex() As UShort
            Get
                Return CType(Me("myReportDecimalIndex"), UShort)
            End Get
            Set(ByVal value As UShort)
                Me("myReportDecimalIndex") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("97")>  _
        Public Property myReportAbsolute() As Decimal
            Get
                Return CType(Me("myReportAbsolute"), Decimal)
            End Get
            Set(ByVal value As Decimal)
                Me("myReportAbsolute") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property myLinkChannelScaling() As Boolean
            Get
                Return CType(Me("myLinkChannelScaling"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("myLinkChannelScaling") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My
    
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Module MySettingsProperty
        
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.RealTimeDeadweightSystem.My.MySettings
            Get
                Return Global.RealTimeDeadweightSystem.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
