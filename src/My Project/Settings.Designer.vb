Namespace My

    ''' <summary>
    ''' The import's settings, kept in App.config (JKImportFA.exe.config beside the program).
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Public Shared ReadOnly Property [Default] As MySettings = CType(Synchronized(New MySettings()), MySettings)

        ''' <summary>
        ''' Twr_TwrID of the one article that every line is posted on.
        ''' </summary>
        <Global.System.Configuration.ApplicationScopedSetting(), Global.System.Configuration.DefaultSettingValue("1")>
        Public ReadOnly Property Towar_ID As Integer
            Get
                Return Me("Towar_ID")
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSetting(), Global.System.Configuration.DefaultSettingValue("0")>
        Public ReadOnly Property Bufor As Integer
            Get
                Return Me("Bufor")
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")>
        Public ReadOnly Property Fiskalizuj As Boolean
            Get
                Return Me("Fiskalizuj")
            End Get
        End Property

        ''' <summary>
        ''' DeA_DeAId of the attributes for the order number, the company ID and the restaurant ID.
        ''' </summary>
        <Global.System.Configuration.ApplicationScopedSetting(), Global.System.Configuration.DefaultSettingValue("1")>
        Public ReadOnly Property AtrIDZamowienia As Integer
            Get
                Return Me("AtrIDZamowienia")
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSetting(), Global.System.Configuration.DefaultSettingValue("2")>
        Public ReadOnly Property AtrIDFirmy As Integer
            Get
                Return Me("AtrIDFirmy")
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSetting(), Global.System.Configuration.DefaultSettingValue("3")>
        Public ReadOnly Property AtrIDDostawcy As Integer
            Get
                Return Me("AtrIDDostawcy")
            End Get
        End Property

        ''' <summary>
        ''' The ERP login: operator, password and company.
        ''' </summary>
        <Global.System.Configuration.ApplicationScopedSetting(), Global.System.Configuration.DefaultSettingValue("ADMIN")>
        Public ReadOnly Property [Operator] As String
            Get
                Return Me("Operator")
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public ReadOnly Property Haslo As String
            Get
                Return Me("Haslo")
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSetting(), Global.System.Configuration.DefaultSettingValue("DEMO")>
        Public ReadOnly Property Firma As String
            Get
                Return Me("Firma")
            End Get
        End Property

    End Class

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings As Global.JK_Import_FA.My.MySettings
            Get
                Return Global.JK_Import_FA.My.MySettings.Default
            End Get
        End Property
    End Module

End Namespace
