Imports SettingsManager
Namespace ComponentModel
''' <summary>
''' Typed access to stored settings. Each getter returns its default when nothing is stored under
''' that SettingNames key.
''' </summary>
Public Class MapiSettings
    Inherits UserAssemblyProductSettings


    Public Enum SettingNames
        AutoDiscoverSaveResultsFilePath
        AutoDiscoverSaveResults
        AutoDiscoverAllowRedirect
        AutoDiscoverUrlRootPath
        AutoDiscoverUrlForOffice365
        OutlookAnywhereOffice365ProxyServer
        CopyItemsTotalDelayMsBeforeFail
        CopyItemsRetryDelayIncreaseFactor
        CopyItemsRetryDelayMS
        ModernAuthAutoDiscoverHostsPattern
    End Enum
    ''' <summary>
    ''' Initial delay to wait before retrying CopyItems command if the object is in use. This will normaly increment
    ''' by the _CopyItemsRetryDelayIncreaseFactor setting per retry time the item is accessed.
    ''' </summary>
    ''' <returns></returns>
    Public Property CopyItemsRetryDelayMS As Integer
        Get
            ' Default 500 ms.
            Return MyBase.GetValue(SettingNames.CopyItemsRetryDelayMS, 500)
        End Get
        Set(value As Integer)
            MyBase.Value(SettingNames.CopyItemsRetryDelayMS) = value
        End Set
    End Property
    ''' <summary>
    ''' This value is multiplied against the next retry delay. Initial retry default is 0.5 seconds (500 MS)
    ''' however a factor of 1.4, progresses the retry time to [500,700,980,1372,1916...]. _CopyItemsTotalDelayMsBeforeFail
    ''' is the limit of MS delay before throwing an exception 
    ''' </summary>
    ''' <returns></returns>
    Public Property CopyItemsRetryDelayIncreaseFactor As Single
        Get
            ' Default 1.2, so from the 500 ms default the delays run 500, 600, 720, 864 ms. Twelve
            ' such delays sum to about 19,790 ms, just under the 20000 ms default total.
            Return MyBase.GetValue(SettingNames.CopyItemsRetryDelayIncreaseFactor, 1.2)
        End Get
        Set(value As Single)
            MyBase.Value(SettingNames.CopyItemsRetryDelayIncreaseFactor) = value
        End Set
    End Property
    ''' <summary>
    ''' See description on CopyItemsRetryDelayIncreaseFactor 
    ''' </summary>
    ''' <returns></returns>
    Public Property CopyItemsTotalDelayMsBeforeFail As Integer
        Get
            ' Default 20000 ms, which is 20 seconds.
            Return MyBase.GetValue(SettingNames.CopyItemsTotalDelayMsBeforeFail, 20000)
        End Get
        Set(value As Integer)
            MyBase.Value(SettingNames.CopyItemsTotalDelayMsBeforeFail) = value
        End Set
    End Property
    ''' <summary>
    ''' Stores the outlook.office365.com proxy for initial outlook anywhere connection to exchange online
    ''' </summary>
    ''' <returns></returns>
    Public Property OutlookAnywhereOffice365ProxyServer As String
        Get
            ' A host name only, with no scheme or path.
            Return MyBase.GetValue(SettingNames.OutlookAnywhereOffice365ProxyServer, "outlook.office365.com")
        End Get
        Set(value As String)
            MyBase.Value(SettingNames.OutlookAnywhereOffice365ProxyServer) = value
        End Set
    End Property
    ''' <summary>
    ''' Stores the URL for the AutoDiscover URL for office 365 (https://autodiscover-s.outlook.com/autodiscover/autodiscover.xml) 
    ''' </summary>
    ''' <returns></returns>
    Public Property AutoDiscoverUrlForOffice365 As String
        Get
            Return MyBase.GetValue(SettingNames.AutoDiscoverUrlForOffice365, "https://autodiscover-s.outlook.com/autodiscover/autodiscover.xml")
        End Get
        Set(value As String)
            MyBase.Value(SettingNames.AutoDiscoverUrlForOffice365) = value
        End Set
    End Property

    Public Property ModernAuthAutoDiscoverHostsPattern As String
        Get
            ' Reading has a side effect. One exact older stored value is swapped for a pattern
            ' that also covers the us, de and cn domains, and that pattern is written back, so the
            ' swap happens once. Any other stored value is returned unchanged, as is the unset
            ' default here, which covers only com and us.
            Dim val = MyBase.GetValue(SettingNames.ModernAuthAutoDiscoverHostsPattern, "outlook\.office365\.com|outlook\.office365\.us|autodiscover\.outlook\.com|autodiscover\.outlook\.us|autodiscover-s\.outlook\.com|autodiscover-s\.outlook\.us")
            If val = "outlook\.office365\.com|autodiscover\.outlook\.com|autodiscover-s\.outlook\com" Then
                val = "outlook\.office365\.(?:com|us|de|cn)|autodiscover\.outlook\.(?:com|us|de|cn)|autodiscover-s\.outlook\.(?:com|us|de|cn)"
                MyBase.Value(SettingNames.ModernAuthAutoDiscoverHostsPattern) = val
            End If
            Return val
        End Get
        Set(value As String)
            MyBase.Value(SettingNames.ModernAuthAutoDiscoverHostsPattern) = value
        End Set
    End Property

    Public Property AutoDiscoverUrlRootPath As String
        Get
            ' Path part only, beginning with a slash.
            Return MyBase.GetValue(SettingNames.AutoDiscoverUrlRootPath, "/autodiscover/autodiscover.xml")
        End Get
        Set(value As String)
            MyBase.Value(SettingNames.AutoDiscoverUrlRootPath) = value
        End Set
    End Property
    ''' <summary>
    ''' Default setting to allow the Microsoft.Exchange.WebServices.Autodiscover.AutodiscoverService to attempt to follow a redirect
    ''' </summary>
    ''' <returns></returns>
    Public Property AutoDiscoverAllowRedirect As Boolean
        Get
            Return MyBase.GetValue(SettingNames.AutoDiscoverAllowRedirect, True)
        End Get
        Set(value As Boolean)
            MyBase.Value(SettingNames.AutoDiscoverAllowRedirect) = value
        End Set
    End Property
    ''' <summary>
    ''' Stores the Microsoft.Exchange.WebServices.Autodiscover.UserSettingName.InternalRpcClientServer in the ADEmail.Tag
    ''' property as well as saves the results to disk.
    ''' </summary>
    ''' <returns></returns>
    Public Property AutoDiscoverSaveResults As Boolean
        Get
            Return MyBase.GetValue(SettingNames.AutoDiscoverSaveResults, False)
        End Get
        Set(value As Boolean)
            MyBase.Value(SettingNames.AutoDiscoverSaveResults) = value
        End Set
    End Property
    ''' <summary>
    ''' Path on persistent disk where auto discover results are saved
    ''' </summary>
    ''' <returns></returns>
    Public Property AutoDiscoverSaveResultsFilePath As String
        Get
            ' The default is a folder under the local application-data directory. If LOCALAPPDATA
            ' is unset, Environ returns an empty string and the path becomes relative.
            Dim f As String = MyBase.GetValue(SettingNames.AutoDiscoverSaveResultsFilePath, IO.Path.Combine(Environ("localappdata"), "Ellerix\AutoDiscoverResults"))
            If IO.Directory.Exists(f) = False Then
                ' Reading creates the folder. A failure is ignored, so the returned path may not
                ' exist.
                Try
                    IO.Directory.CreateDirectory(f)
                Catch ex As Exception

                End Try

            End If
            Return f
        End Get
        Set(value As String)
            ' Blank input restores the default instead of storing an empty path.
            If String.IsNullOrWhiteSpace(value) Then value = IO.Path.Combine(Environ("localappdata"), "Ellerix\AutoDiscoverResults")
            MyBase.Value(SettingNames.AutoDiscoverSaveResultsFilePath) = value
        End Set
    End Property
End Class
End Namespace
