Imports System.ComponentModel
Imports System.Runtime.Serialization

''' <summary>
''' Only properties marked DataMember take part in data contract serialization, so SettingPassword
''' and the four MQ properties are left out of any serialized copy of this object.
''' </summary>
<DataContract()> _
Public NotInheritable Class ApplicationConfig


#Region "变量声明"
    ''' <summary>
    ''' Every property reads and writes through this one ConfigManager. InitialData replaces it, so
    ''' references taken before a reload point at the old instance.
    ''' </summary>
    Friend pConfig As ConfigManager

    ''' <summary>
    ''' The MQPassword getter and setter both use this key, so the stored text can only be decrypted
    ''' with the same key it was encrypted with; changing it makes passwords saved earlier
    ''' unreadable.
    ''' </summary>
    Const EKey As String = "CHANGEME"      '字符串加密密钥

#End Region

#Region "构造函数"

    ''' <summary>
    ''' A new instance has no pConfig yet, so construction always loads the default
    ''' Application.config through InitialData.
    ''' </summary>
    Public Sub New()
        If pConfig Is Nothing Then
            Call Me.InitialData()
        End If
    End Sub
#End Region

#Region "公共属性"

#Region "API注册信息"

    ''' <summary>
    ''' Category, Description and DefaultValue only affect how a PropertyGrid shows and resets the
    ''' property. The value actually returned when the key is missing is the second argument to
    ''' GetValue.
    ''' </summary>
    <DataMember()> <Category("API设置")> <Description("UseAPI")> <DefaultValue(True)>
    Public Property UseAPI() As Boolean
        Get
            ' The stored value is converted with CBool, so a stored "False" reads back as False
            ' and a missing key falls back to True.
            Return CBool(Me.pConfig.GetValue("UseAPI", True))
        End Get
        Set(ByVal value As Boolean)
            Me.pConfig.UpdateValue("UseAPI", value)
        End Set
    End Property

    <DataMember()> <Category("API设置")> <Description("API地址")> <DefaultValue("http://127.0.0.1")>
    Public Property APIHost() As String
        Get
            Return CStr(Me.pConfig.GetValue("ApiHost", "http://127.0.0.1"))
        End Get
        Set(ByVal value As String)
            Me.pConfig.UpdateValue("ApiHost", value)
        End Set
    End Property

#End Region

#Region "服务相关属性"

    ''' <summary>
    ''' Browsable(False) hides this from a PropertyGrid, so it can only be changed in code.
    ''' </summary>
    <DataMember()> <Category("服务")> <Description("启动模式")> <Browsable(False)> <DefaultValue(GetType(StartType), "2")>
    Public Property StartMode() As StartType
        Get
            ' The stored text is parsed with CInt and implicitly converted to StartType; a missing
            ' key yields StartType.Service.
            Return CInt(Me.pConfig.GetValue("StartMode", StartType.Service))
        End Get
        Set(ByVal value As StartType)
            ' The enum is stored as its integer text, so a value of 2 is written as "2", which the
            ' getter parses back with CInt.
            Me.pConfig.UpdateValue("StartMode", CStr(CInt(value)))
        End Set
    End Property

    <DataMember()> <Category("服务")> <Description("是否自动启动")> <Browsable(False)>
    Public Property AutoStart() As Boolean
        Get
            Return CBool(Me.pConfig.GetValue("AutoStart", True))
        End Get
        Set(ByVal value As Boolean)
            Me.pConfig.UpdateValue("AutoStart", value)
        End Set
    End Property

    ''' <summary>
    ''' The SHA-256, in hex, of the upper-case password that the manager asks for before it saves.
    ''' </summary>
    <Category("服务")> <Description("设置密码")> <Browsable(False)>
    Public Property SettingPassword() As String
        Get
            ' The fallback is returned until a value is stored. The setter writes the value
            ' exactly as given, so callers must hash the password before assigning it.
            Return CStr(Me.pConfig.GetValue("SettingPassword", "ade9e897127b9da0df8a429ceedbc44ee864945bc78377baaf6effb9e7853cd5"))
        End Get
        Set(ByVal value As String)
            Me.pConfig.UpdateValue("SettingPassword", value)
        End Set
    End Property

    <DataMember()> <Category("服务")> <Description("WCF端口")> <DefaultValue(9100)>
    Public Property ManagementPort() As Integer
        Get
            Return CInt(Me.pConfig.GetValue("ManagementPort", 9100))
        End Get
        Set(ByVal value As Integer)
            Me.pConfig.UpdateValue("ManagementPort", value)
        End Set
    End Property


    <DataMember()> <Category("服务")> <Description("是否记载Log日志")> <DefaultValue(True)>
    Public Property IsLog() As Boolean
        Get
            Return CBool(Me.pConfig.GetValue("IsLog", True))
        End Get
        Set(ByVal value As Boolean)
            Me.pConfig.UpdateValue("IsLog", value)
        End Set
    End Property
    <DataMember()> <Category("服务")> <Description("是否记载详细Log日志")> <DefaultValue(False)>
    Public Property IsDetailLog() As Boolean
        Get
            Return CBool(Me.pConfig.GetValue("IsDetailLog", False))
        End Get
        Set(ByVal value As Boolean)
            Me.pConfig.UpdateValue("IsDetailLog", value)
        End Set
    End Property

#End Region

    <DataMember()> <Category("进程设置")> <Description("打印进程文件")> <DefaultValue("MQPrintClientProcess.exe")>
    Public Property ProcessFile() As String
        Get
            Return CStr(Me.pConfig.GetValue("ProcessFile", "MQPrintClientProcess.exe"))
        End Get
        Set(ByVal value As String)
            Me.pConfig.UpdateValue("ProcessFile", value)
        End Set
    End Property

    <DataMember()> <Category("进程设置")> <Description("是否隐藏")> <DefaultValue(True)>
    Public Property IsProcessHidden() As Boolean
        Get
            Return CBool(Me.pConfig.GetValue("IsProcessHidden", False))
        End Get
        Set(ByVal value As Boolean)
            Me.pConfig.UpdateValue("IsProcessHidden", value)
        End Set
    End Property

    <DataMember()> <Category("进程设置")> <Description("进程监听时间(秒)")> <DefaultValue(10)>
    Public Property ProcessListenVal() As Integer
        Get
            ' Like the other numeric settings, the stored text is parsed with CInt; a missing key
            ' gives 10.
            Return CInt(Me.pConfig.GetValue("ProcessListenVal", 10))
        End Get
        Set(ByVal value As Integer)
            Me.pConfig.UpdateValue("ProcessListenVal", value)
        End Set
    End Property

    <DataMember()> <Category("进程设置")> <Description("进程运行时间(秒)")> <DefaultValue(3600)>
    Public Property ProcessRunTime() As Integer
        Get
            Return CInt(Me.pConfig.GetValue("ProcessRunTime", 3600))
        End Get
        Set(ByVal value As Integer)
            Me.pConfig.UpdateValue("ProcessRunTime", value)
        End Set
    End Property

    <DataMember()> <Category("其他")> <Description("是否使用打印机驱动打印")> <DefaultValue(True)>
    Public Property IsUsePrinterDrive() As Boolean
        Get
            Return CBool(Me.pConfig.GetValue("IsUsePrinterDrive", True))
        End Get
        Set(ByVal value As Boolean)
            Me.pConfig.UpdateValue("IsUsePrinterDrive", value)
        End Set
    End Property

    <DataMember()> <Category("其他")> <Description("是否忽略失败的打印数据")> <DefaultValue(True)>
    Public Property IgnorePrintFail() As Boolean
        Get
            Return CBool(Me.pConfig.GetValue("IgnorePrintFail", True))
        End Get
        Set(ByVal value As Boolean)
            Me.pConfig.UpdateValue("IgnorePrintFail", value)
        End Set
    End Property


    <Category("打印")> <Description("MQ服务地址")> <DefaultValue("")>
    Public Property MQServer() As String
        Get
            Return CStr(Me.pConfig.GetValue("MQServer", ""))
        End Get
        Set(ByVal value As String)
            Me.pConfig.UpdateValue("MQServer", value)
        End Set
    End Property

   
    <Category("打印")> <Description("MQ服务端口")> <DefaultValue(5672)>
    Public Property MQPort() As Integer
        Get
            Return CInt(Me.pConfig.GetValue("MQPort", 5672))
        End Get
        Set(ByVal value As Integer)
            Me.pConfig.UpdateValue("MQPort", value)
        End Set
    End Property

    <Category("打印")> <Description("MQ用户名")> <DefaultValue("")>
    Public Property MQUserName() As String
        Get
            Return CStr(Me.pConfig.GetValue("MQUserName", ""))
        End Get
        Set(ByVal value As String)
            Me.pConfig.UpdateValue("MQUserName", value)
        End Set
    End Property

    ''' <summary>
    ''' PasswordPropertyText makes a PropertyGrid mask the characters while still showing the entry.
    ''' </summary>
    <Category("打印")> <Description("MQ用户密码")> <DefaultValue("")> <PasswordPropertyText(True)> <Browsable(True)>
    Public Property MQPassword() As String
        Get

            ' Without a stored value this is the empty fallback, which is returned as is instead
            ' of being passed to Decrypt.
            Dim pwdValue As String = CStr(Me.pConfig.GetValue("MQPassword", ""))
            If pwdValue.Length > 0 Then
                Return DESEncrypt.Decrypt(pwdValue, EKey)
            Else
                Return pwdValue
            End If

        End Get
        Set(ByVal value As String)
            ' Any assigned value, including an empty one, is encrypted before it is stored, so the
            ' configuration never holds the plain password.
            Me.pConfig.UpdateValue("MQPassword", DESEncrypt.Encrypt(value, EKey))
        End Set
    End Property


#End Region

#Region "方法"

    ''' <summary>
    ''' After the manager saves, InitialData is called with no path and loads the default file
    ''' again. An instance that was pointed at another path goes back to Application.config after
    ''' saving.
    ''' </summary>
    Public Sub SaveData()
        '保存信息
        Me.pConfig.SaveData()
        '重新初始化配置文件
        Me.InitialData()
    End Sub

    Public Sub InitialData(Optional ByVal pathStr As String = "")
        ' A path made only of spaces trims to length zero and counts as empty, so the default file
        ' is used.
        If pathStr.Trim.Length > 0 Then
            Me.pConfig = New ConfigManager(pathStr)
        Else
            ' The default file sits in the application's base directory, not the current working
            ' directory, so the same file is found however the process is started.
            Me.pConfig = New ConfigManager(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Application.config"))
        End If
    End Sub

#End Region

End Class
