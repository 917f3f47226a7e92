' Loads and saves the application's settings as shared fields, persisted as values under a
' per-user registry key. Load reads each value with a fallback default, resolves the IP address,
' and then fills the visible-column list. Save writes everything back, including one True/False
' entry per column in a "Columns" subkey. Callers must run Load before using the fields, since
' SelectedColumns stays unset until then.
Imports Microsoft.Win32
Imports System.Net

Public Class clsSettings
    Public Shared IpAddress As String
    Public Shared PortNum As Integer
    Public Shared UseHttpJolie As Boolean
    Public Shared UseLocalIP As Boolean
    Public Shared IgnoreTV As Boolean
    Public Shared IgnoreSameParent As Boolean
    Public Shared NoParents As Boolean

    ''' <summary>
    ''' CreateSubKey opens the key, or creates it if missing, when the class is first used, so both
    ''' later reads and writes work.
    ''' </summary>
    Private Shared RegKey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Sample Vendor\DoubleDips2")
    ''' <summary>
    ''' Holds one value per entry in ColumnNames, stored as "True" or "False".
    ''' </summary>
    Private Shared ColRegKey As RegistryKey = RegKey.CreateSubKey("Columns")
    Public Shared MaxYearDiff As Integer = 1

    Public Shared SelectedColumns As List(Of String)
    Private Const cIpAddress = "IpAddress"
    Private Const cPortNum = "PortNum"
    Private Const cUseHttpJolie = "UseHttpJolie"
    Private Const cUseLocalIP = "useLocalIP"
    Private Const cIgnoreTV As String = "Ignore TV"
    Private Const cIgnoreSameParent As String = "Ignore same parent"
    Private Const cMaxYearDiff As String = "Max year diff"
    Private Const cNoParents As String = "No parents"
    Private Const cColumnOrder As String = "Column order"
    Public Shared ColumnOrder() As String
    Private Const cExportPath As String = "ExportPath"
    Public Shared ExportPath As String
    ''' <summary>
    ''' This array decides which registry entries LoadColumns and SaveColumns handle, and gives the
    ''' default column order.
    ''' </summary>
    Friend Shared ColumnNames() As String = {"FirstInGroup", "ColorCheck", "Select", "ID", "CollNr", "Title", "Media", "Child", "OriginalTitle", "Edition", "System",
                "Runtime", "ProdYear", "Released", "Purchased", "Locality", "Regions", "Aspect", "Audio", "Subtitles"}
    ''' <summary>
    ''' Defaults are strings converted with CBool/CInt, so a missing value gives the same result as
    ''' a stored one; any failure is shown and later fields stay at their previous values.
    ''' </summary>
    Public Shared Sub Load()
        Try
            UseLocalIP = CBool(RegKey.GetValue(cUseLocalIP, "True"))
            UseHttpJolie = CBool(RegKey.GetValue(cUseHttpJolie, "True"))
            PortNum = CInt(RegKey.GetValue(cPortNum, "41415"))
            If UseLocalIP Then
                ' When the local IP is used, any stored address is ignored and the host lookup
                ' wins.
                IpAddress = GetIpAddress()
            Else
                ' The default argument is evaluated first, so the host lookup runs even when a
                ' stored address exists.
                IpAddress = RegKey.GetValue(cIpAddress, GetIpAddress()).ToString
            End If
            IgnoreTV = CBool(RegKey.GetValue(cIgnoreTV, "False"))
            IgnoreSameParent = CBool(RegKey.GetValue(cIgnoreSameParent, "False"))
            MaxYearDiff = CInt(RegKey.GetValue(cMaxYearDiff, 0))
            NoParents = CBool(RegKey.GetValue(cNoParents, "False"))
            ' The order is stored as one comma-joined string; by default it is every column name
            ' in declared order.
            ColumnOrder = Split(RegKey.GetValue(cColumnOrder, String.Join(",", ColumnNames)), ",")
            ExportPath = RegKey.GetValue(cExportPath, String.Empty)
            LoadColumns()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Booleans are stored as "True"/"False" strings, which matches the CBool conversion in Load.
    ''' </summary>
    Public Shared Sub Save()
        Try
            RegKey.SetValue(cUseLocalIP, UseLocalIP.ToString, RegistryValueKind.String)
            RegKey.SetValue(cUseHttpJolie, UseHttpJolie.ToString, RegistryValueKind.String)
            RegKey.SetValue(cPortNum, PortNum, RegistryValueKind.DWord)
            RegKey.SetValue(cIpAddress, IpAddress, RegistryValueKind.String)
            RegKey.SetValue(cIgnoreTV, IgnoreTV.ToString, RegistryValueKind.String)
            RegKey.SetValue(cIgnoreSameParent, IgnoreSameParent.ToString, RegistryValueKind.String)
            RegKey.SetValue(cMaxYearDiff, MaxYearDiff, RegistryValueKind.DWord)
            RegKey.SetValue(cNoParents, NoParents.ToString, RegistryValueKind.String)
            RegKey.SetValue(cColumnOrder, String.Join(",", ColumnOrder))
            RegKey.SetValue(cExportPath, ExportPath, Microsoft.Win32.RegistryValueKind.String)
            SaveColumns()
            ' These two values are only written here and are not read back by Load.
            RegKey.SetValue("InstallDirectory", My.Application.Info.DirectoryPath)
            RegKey.SetValue("InstallVersion", My.Application.Info.Version.ToString)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Keeps the last resolved address that is not IPv6 link-local, so the result may be IPv4 or
    ''' IPv6 depending on the order of addresses; it returns an empty string if none qualifies or if
    ''' the lookup fails.
    ''' </summary>
    Private Shared Function GetIpAddress() As String
        Dim retval As String = String.Empty
        Try
            Dim HostName As String = Dns.GetHostName()
            Dim MyIP() As IPAddress = Dns.GetHostAddresses(HostName)

            For Each Adrs As IPAddress In MyIP
                If Adrs.IsIPv6LinkLocal = False Then
                    retval = Adrs.ToString
                End If
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return retval
    End Function
    ''' <summary>
    ''' A column without a stored entry defaults to visible, so names newly added to ColumnNames
    ''' appear until they are hidden.
    ''' </summary>
    Public Shared Sub LoadColumns()
        SelectedColumns = New List(Of String)
        For ix As Integer = 0 To ColumnNames.Count - 1
            Dim Name As String = ColumnNames(ix)
            If CBool(ColRegKey.GetValue(Name, "True")) Then
                SelectedColumns.Add(Name)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Needs SelectedColumns to be filled by LoadColumns first; every known column gets an entry,
    ''' so a hidden one is stored as "False" rather than removed.
    ''' </summary>
    Public Shared Sub SaveColumns()
        For ix As Integer = 0 To ColumnNames.Count - 1
            Dim Name As String = ColumnNames(ix)
            Dim IsVisible As Boolean = SelectedColumns.Contains(Name)
            ColRegKey.SetValue(Name, IsVisible.ToString, RegistryValueKind.String)
        Next
    End Sub
End Class
