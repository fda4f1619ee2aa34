Option Strict On
Option Explicit On

' The project's settings: LevelDepth (the referral levels credited, 0 = the partner only), SystemType
' (1 points per level, 2 discount, 3 other) and Field0..Field14 ("percent;0;0" per level), saved by
' the Settings form and read by the bonus calculation.
Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0")> _
        Public Property LevelDepth() As Byte
            Get
                Return CType(Me("LevelDepth"), Byte)
            End Get
            Set(value As Byte)
                Me("LevelDepth") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("1")> _
        Public Property SystemType() As Byte
            Get
                Return CType(Me("SystemType"), Byte)
            End Get
            Set(value As Byte)
                Me("SystemType") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0;0;0")> _
        Public Property Field0() As String
            Get
                Return CType(Me("Field0"), String)
            End Get
            Set(value As String)
                Me("Field0") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0;0;0")> _
        Public Property Field1() As String
            Get
                Return CType(Me("Field1"), String)
            End Get
            Set(value As String)
                Me("Field1") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0;0;0")> _
        Public Property Field2() As String
            Get
                Return CType(Me("Field2"), String)
            End Get
            Set(value As String)
                Me("Field2") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0;0;0")> _
        Public Property Field3() As String
            Get
                Return CType(Me("Field3"), String)
            End Get
            Set(value As String)
                Me("Field3") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0;0;0")> _
        Public Property Field4() As String
            Get
                Return CType(Me("Field4"), String)
            End Get
            Set(value As String)
                Me("Field4") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0;0;0")> _
        Public Property Field5() As String
            Get
                Return CType(Me("Field5"), String)
            End Get
            Set(value As String)
                Me("Field5") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0;0;0")> _
        Public Property Field6() As String
            Get
                Return CType(Me("Field6"), String)
            End Get
            Set(value As String)
                Me("Field6") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0;0;0")> _
        Public Property Field7() As String
            Get
                Return CType(Me("Field7"), String)
            End Get
            Set(value As String)
                Me("Field7") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0;0;0")> _
        Public Property Field8() As String
            Get
                Return CType(Me("Field8"), String)
            End Get
            Set(value As String)
                Me("Field8") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0;0;0")> _
        Public Property Field9() As String
            Get
                Return CType(Me("Field9"), String)
            End Get
            Set(value As String)
                Me("Field9") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0;0;0")> _
        Public Property Field10() As String
            Get
                Return CType(Me("Field10"), String)
            End Get
            Set(value As String)
                Me("Field10") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0;0;0")> _
        Public Property Field11() As String
            Get
                Return CType(Me("Field11"), String)
            End Get
            Set(value As String)
                Me("Field11") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0;0;0")> _
        Public Property Field12() As String
            Get
                Return CType(Me("Field12"), String)
            End Get
            Set(value As String)
                Me("Field12") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0;0;0")> _
        Public Property Field13() As String
            Get
                Return CType(Me("Field13"), String)
            End Get
            Set(value As String)
                Me("Field13") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0;0;0")> _
        Public Property Field14() As String
            Get
                Return CType(Me("Field14"), String)
            End Get
            Set(value As String)
                Me("Field14") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.WarehouseProElectronicPointsMultiLvl.My.MySettings
            Get
                Return Global.WarehouseProElectronicPointsMultiLvl.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
