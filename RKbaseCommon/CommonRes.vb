Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Reflection
Imports Microsoft.Win32

''' <summary>What every part of RedKey shares: settings, the signed-in user, rights, logs and loaders.</summary>
Partial Public Class CommonRes
    ''' <summary>
    ''' Every registry read and write below opens a subkey of this root in the current user's hive,
    ''' with a section or form name appended, so SaveFormPos and LoadFormPos must be given the same
    ''' name to find each other's values.
    ''' </summary>
    Private Const RegistryRoot As String = "SOFTWARE\\LANMEVIO\\RedKey\\"

    ''' <summary>The tblPreferences rows, by Name, loaded at start.</summary>
    Public Shared GlobalSettings As New RKbaseDictionary
    ''' <summary>
    ''' Must be set before CheckUserRights or GetModuleRights run, since both read its codes with no
    ''' Nothing check; the two log methods write NULL for the user name while it is Nothing.
    ''' </summary>
    Public Shared CurrentUser As RKbaseUser
    Public Shared CurrentClient As RKBaseClient
    Public Shared MainWindow As Form
    Public Shared ODBCConnStr As String
    ''' <summary>
    ''' Handed to each view LoadView creates as its Connection, so it must be set before any view
    ''' loads.
    ''' </summary>
    Public Shared DataConnection As SqlConnection
    Public Shared UserConnection As SqlConnection
    Public Shared ScaleX As Double = 1
    Public Shared ScaleY As Double = 1
    Public Shared ReadOnly CommonResManager As New Resources.ResourceManager("RKbaseCommon.CommonStrings", GetType(CommonRes).Assembly)
    Public Shared ReadOnly ActiveForms As New ActiveFormList

#Region "Settings"
    ''' <summary>
    ''' AppSettings gives Nothing only for a missing key, so a key present with an empty value
    ''' returns "" rather than defaultValue.
    ''' </summary>
    Public Shared Function ConfigStr(ByVal key As String, ByVal defaultValue As String) As String
        Dim value As String = ConfigurationManager.AppSettings(key)
        Return If(value Is Nothing, defaultValue, value)
    End Function

    ''' <summary>
    ''' Nothing is passed as the fallback so that a missing key reaches ToBool as Nothing and yields
    ''' defaultValue; an empty value does the same.
    ''' </summary>
    Public Shared Function ConfigBool(ByVal key As String, ByVal defaultValue As Boolean) As Boolean
        Return ToBool(ConfigStr(key, Nothing), defaultValue)
    End Function

    Public Shared Function SettingStr(ByVal name As String, Optional ByVal defaultValue As String = "") As String
        ' A present name whose value is DBNull or Nothing returns "" through GetStr, not
        ' defaultValue; a Nothing name is never contained and returns defaultValue.
        Return If(GlobalSettings.Contains(name), GetStr(GlobalSettings(name)), defaultValue)
    End Function

    Public Shared Function SettingBool(ByVal name As String, Optional ByVal defaultValue As Boolean = False) As Boolean
        Return ToBool(SettingStr(name, Nothing), defaultValue)
    End Function

    Public Shared Function SettingDbl(ByVal name As String, Optional ByVal defaultValue As Double = 0) As Double
        Dim value As Double
        ' A missing setting reads as "", which fails to parse, so defaultValue comes back. Parsing
        ' is invariant and takes no group separator: "1.5" gives 1.5 and "2e3" gives 2000, but
        ' "1,5" fails and gives defaultValue.
        Return If(Double.TryParse(SettingStr(name), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value), value, defaultValue)
    End Function

    ''' <summary>
    ''' Only an empty or Nothing value falls back to defaultValue; any other value is True for "1"
    ''' or, in any case, "true", "y" or "yes", and False otherwise, so "0", "no" and "2" all give
    ''' False.
    ''' </summary>
    Private Shared Function ToBool(ByVal value As String, ByVal defaultValue As Boolean) As Boolean
        If String.IsNullOrEmpty(value) Then Return defaultValue
        Return value = "1" OrElse InList(value.ToUpperInvariant(), "TRUE", "Y", "YES")
    End Function

    ''' <summary>
    ''' A missing subkey and a missing value both give Nothing, which the typed readers below turn
    ''' into their defaults; Using accepts a Nothing key.
    ''' </summary>
    Private Shared Function RegistryValue(ByVal section As String, ByVal name As String) As Object
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(RegistryRoot & section)
            Return If(key Is Nothing, Nothing, key.GetValue(name))
        End Using
    End Function

    Public Shared Function RegistryDbl(ByVal section As String, ByVal name As String, ByVal defaultValue As Double) As Double
        Dim value As Object = RegistryValue(section, name)
        ' A value that is present but cannot be converted, such as the text "abc", throws
        ' InvalidCastException instead of returning defaultValue.
        Return If(value Is Nothing, defaultValue, CDbl(value))
    End Function

    Public Shared Function RegistryBool(ByVal section As String, ByVal name As String, ByVal defaultValue As Boolean) As Boolean
        Dim value As Object = RegistryValue(section, name)
        ' A stored number converts as zero False and any other value True.
        Return If(value Is Nothing, defaultValue, CBool(value))
    End Function

    Public Shared Function RegistryInt(ByVal section As String, ByVal name As String, ByVal defaultValue As Integer) As Integer
        Dim value As Object = RegistryValue(section, name)
        ' SetHighlight reads a colour's ARGB value through here; a DWORD comes back as stored, and
        ' a text value such as "12" converts to 12.
        Return If(value Is Nothing, defaultValue, CInt(value))
    End Function

    ''' <summary>Puts the form where it was when SaveFormPos last saw it under that name.</summary>
    Public Shared Sub LoadFormPos(ByVal frm As Form, ByVal name As String)
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(RegistryRoot & name)
            ' The Width value marks a saved position; without it the form keeps its own bounds and
            ' state. Any other value that is missing reads as 0 through CInt(Nothing).
            If key Is Nothing OrElse key.GetValue("Width") Is Nothing Then Exit Sub
            frm.SetBounds(CInt(key.GetValue("Left")), CInt(key.GetValue("Top")), CInt(key.GetValue("Width")), CInt(key.GetValue("Height")))
            ' The state is set after the bounds so that a form saved maximized first takes its
            ' normal rectangle, which it returns to when restored.
            frm.WindowState = CType(CInt(key.GetValue("WindowState")), FormWindowState)
        End Using
    End Sub

    Public Shared Sub SaveFormPos(ByVal frm As Form, ByVal name As String)
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(RegistryRoot & name)
            ' RestoreBounds is taken while the form is maximized or minimized so that the
            ' normal-state rectangle, not the screen-filling one, is stored.
            Dim bounds As Rectangle = If(frm.WindowState = FormWindowState.Normal, frm.Bounds, frm.RestoreBounds)
            key.SetValue("Left", bounds.Left)
            key.SetValue("Top", bounds.Top)
            key.SetValue("Width", bounds.Width)
            key.SetValue("Height", bounds.Height)
            ' A minimized form is saved as Normal so that it never reopens minimized; the state is
            ' stored as its integer value.
            key.SetValue("WindowState", CInt(If(frm.WindowState = FormWindowState.Minimized, FormWindowState.Normal, frm.WindowState)))
        End Using
    End Sub
#End Region

#Region "Values"
    Public Shared Function GetStr(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        ' Any other value goes through CStr, so 5 gives "5" and True gives "True".
        Return CStr(value)
    End Function

    Public Shared Function GetInt(ByVal value As Object) As Integer
        ' An empty text gives 0 instead of a cast error; otherwise CInt applies, so "12" gives 12,
        ' 2.5 gives 2 by banker's rounding, and a text such as "x" throws.
        If value Is Nothing OrElse IsDBNull(value) OrElse GetStr(value) = "" Then Return 0
        Return CInt(value)
    End Function

    Public Shared Function GetObject(ByVal value As Object) As Object
        ' MSSqlHelper.ExecuteScalar passes its result through here, so a NULL column and a query
        ' with no rows both reach callers as Nothing.
        Return If(IsDBNull(value), Nothing, value)
    End Function

    ''' <summary>DBNull becomes the empty value of the named type: 0, False, or "" for text and for
    ''' a value whose own type was DBNull.</summary>
    Public Shared Function SafeGetDBNull(ByVal value As Object, ByVal typeName As String) As Object
        If Not IsDBNull(value) Then Return value
        Select Case typeName
            ' The 0 returned is a boxed Integer whichever numeric type was named.
            Case "Int16", "Int32", "Int64", "Byte", "Decimal", "Double", "Single"
                Return 0
            Case "Boolean"
                Return False
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>An empty text goes to the database as NULL.</summary>
    Public Shared Function GetForParam(ByVal value As Object) As Object
        ' Only Nothing, DBNull and "" become NULL; " " and 0 are kept, since GetStr(0) is "0".
        If value Is Nothing OrElse GetStr(value) = "" Then Return DBNull.Value
        Return value
    End Function

    Public Shared Function ClearBrackets(ByVal value As String) As String
        ' "[Order Date]" gives "Order Date"; Nothing gives "".
        Return GetStr(value).Replace("[", "").Replace("]", "")
    End Function

    Public Shared Function InList(ByVal value As Object, ByVal ParamArray items() As Object) As Boolean
        ' Object.Equals needs the same type as well as the same value, so InList(1, 1L) is False
        ' while InList("Y", "Y") is True; with no items the result is False.
        Return items.Any(Function(item) Object.Equals(item, value))
    End Function
#End Region

#Region "Rights"
    ''' <summary>The rights letter of a module for the current user: user and group rights combined.</summary>
    Public Shared Function CheckUserRights(ByVal iCounter As Integer) As String
        Dim db As MSSqlHelper = MSSqlHelper.UserDbGlobalMSSqlHelper
        ' A missing row reads as "" and so counts as 1 in RightsValue.
        Dim userRights As String = GetStr(db.ExecuteScalar("SELECT [Rights] FROM tblUsers2Modules WHERE [UserUCode]=@PARAM0 AND [COUNTER]=@PARAM1", CurrentUser.UserUCode, iCounter))
        Dim groupRights As String = GetStr(db.ExecuteScalar("SELECT [Rights] FROM tblGroups2Modules WHERE [GroupUCode]=@PARAM0 AND [COUNTER]=@PARAM1", CurrentUser.UserGroupUCode, iCounter))
        ' User and group bits are ORed, and the highest combination reached wins. Example: user
        ' "R" (2) and group "U" (4) give 6, which falls to "U"; user "D" (8) and group "U" (4)
        ' give 12, "X"; no rows on either side give 1, "N".
        Select Case RightsValue(groupRights) Or RightsValue(userRights)
            Case Is >= 28 : Return "F"
            Case Is >= 24 : Return "Z"
            Case Is >= 20 : Return "Y"
            Case Is >= 16 : Return "A"
            Case Is >= 12 : Return "X"
            Case Is >= 8 : Return "D"
            Case Is >= 4 : Return "U"
            Case Is >= 2 : Return "R"
            Case Else : Return "N"
        End Select
    End Function

    ''' <summary>The option bits of a rights letter: No 1, Read 2, Update 4, Delete 8, Add 16.</summary>
    Public Shared Function RightsValue(ByVal rights As String) As Integer
        ' F is 4+8+16, X is 4+8, Y is 4+16 and Z is 8+16; "N", "" and any unknown letter give 1,
        ' which CheckUserRights maps to "N" unless the other side adds bits.
        Select Case rights
            Case "R" : Return 2
            Case "U" : Return 4
            Case "D" : Return 8
            Case "A" : Return 16
            Case "F" : Return 28
            Case "X" : Return 12
            Case "Y" : Return 20
            Case "Z" : Return 24
            Case Else : Return 1
        End Select
    End Function

    ''' <summary>The current user's rights on the module the item belongs to; "R" for a menu that no
    ''' row of the user or the group allows ("Y") and one marks read-only ("R").</summary>
    Public Shared Function GetModuleRights(ByVal itemCounter As Integer) As String
        Dim db As MSSqlHelper = MSSqlHelper.UserDbGlobalMSSqlHelper
        Dim userMenu As String = GetStr(db.ExecuteScalar("SELECT [MenuAllowed] FROM tblUsers2Menus WHERE [UserUCode]=@PARAM0 AND [COUNTER]=@PARAM1", CurrentUser.UserUCode, itemCounter))
        Dim groupMenu As String = GetStr(db.ExecuteScalar("SELECT [MenuAllowed] FROM tblGroups2Menus WHERE [GroupUCode]=@PARAM0 AND [COUNTER]=@PARAM1", CurrentUser.UserGroupUCode, itemCounter))
        ' Read-only wins only when neither row allows the menu and at least one marks it "R": user
        ' "R" with group "" gives "R", but user "R" with group "Y" goes on to the module's rights,
        ' as do two missing rows.
        If userMenu <> "Y" AndAlso groupMenu <> "Y" AndAlso (userMenu = "R" OrElse groupMenu = "R") Then Return "R"
        ' The module's header row is the one with the same MODULE and FUNCTION '1', else '0'; an
        ' unknown itemCounter makes the inner query NULL, so no row comes back.
        Dim moduleCounter As Object = db.ExecuteScalar(
            "SELECT TOP 1 [COUNTER] FROM APPMGR WHERE [MODULE]=(SELECT [MODULE] FROM APPMGR WHERE [COUNTER]=@PARAM0) " &
            "AND ([FUNCTION]='0' OR [FUNCTION]='1') ORDER BY [FUNCTION] DESC", itemCounter)
        ' No header row gives "N"; otherwise the header's counter is checked in CheckUserRights,
        ' so every item of a module gets that module's rights.
        Return If(moduleCounter Is Nothing, "N", CheckUserRights(GetInt(moduleCounter)))
    End Function
#End Region

#Region "Logs"
    Public Shared Sub LogAccess(ByVal action As String, ByVal objectName As Object, ByVal employeeId As Integer)
        ' CObj gives If a common type for DBNull and String. The object name goes through
        ' GetForParam so an empty one is stored as NULL; a Nothing action is bound as NULL by
        ' MSSqlHelper.
        MSSqlHelper.UserDbGlobalMSSqlHelper.ExecuteNonQuery(
            "INSERT INTO tblAccessLog (LogDate, UserName, Action, ObjectName, EmployeeID) VALUES (GETDATE(), @PARAM0, @PARAM1, @PARAM2, @PARAM3)",
            If(CurrentUser Is Nothing, DBNull.Value, CObj(CurrentUser.UserName)), action, GetForParam(objectName), employeeId)
    End Sub

    Public Shared Sub LogUsers(ByVal userName As String, ByVal groupName As String, ByVal action As String, ByVal details As String)
        ' The acting user fills ChangedBy, while userName and groupName name the account the entry
        ' is about.
        MSSqlHelper.UserDbGlobalMSSqlHelper.ExecuteNonQuery(
            "INSERT INTO tblUsersLog (LogDate, UserName, GroupName, Action, Details, ChangedBy) VALUES (GETDATE(), @PARAM0, @PARAM1, @PARAM2, @PARAM3, @PARAM4)",
            GetForParam(userName), GetForParam(groupName), action, GetForParam(details), If(CurrentUser Is Nothing, DBNull.Value, CObj(CurrentUser.UserName)))
    End Sub
#End Region

#Region "Loaders"
    ''' <summary>Loads &lt;asmDir&gt;\bin\&lt;name&gt;.dll; an empty asmDir becomes the item's folder under ViewsPath.</summary>
    Public Shared Function LoadAssembly(ByVal moduleFolder As String, ByVal name As String, ByVal isProgram As Boolean, ByRef asmDir As String) As Assembly
        ' asmDir is ByRef so the caller learns the folder used. With ViewsPath "C:\RK",
        ' moduleFolder "Sales", name "Orders" and isProgram False, asmDir becomes
        ' C:\RK\Sales\Views\Orders and C:\RK\Sales\Views\Orders\bin\Orders.dll is loaded; a given
        ' asmDir ignores moduleFolder and isProgram.
        If String.IsNullOrEmpty(asmDir) Then
            asmDir = Path.Combine(ConfigStr("ViewsPath", ""), moduleFolder, If(isProgram, "Programs", "Views"), name)
        End If
        Return Assembly.LoadFrom(Path.Combine(asmDir, "bin", name & ".dll"))
    End Function

    ''' <summary>Creates &lt;name&gt;.cls&lt;name&gt; from the program's folder of the module.</summary>
    Public Shared Function LoadProgram(ByVal name As String, ByVal moduleFolder As String) As Object
        ' The literal reaches the ByRef asmDir as a copy, so the folder is always built under
        ' ViewsPath. For "Invoice" the type is Invoice.clsInvoice; CreateInstance gives Nothing
        ' when there is no such type.
        Return LoadAssembly(moduleFolder, name, True, "").CreateInstance(name & ".cls" & name)
    End Function

    ''' <summary>Creates the view whose APPMGR VIEWNAME is &lt;assemblyName&gt;.&lt;viewName&gt;, unshown.</summary>
    Public Shared Function LoadView(ByVal viewName As String, ByVal assemblyName As String) As Form
        Dim db As MSSqlHelper = MSSqlHelper.UserDbGlobalMSSqlHelper
        ' The key has the form "Orders.OrderList"; when several rows match, only the first is
        ' used.
        Dim rows As DataTable = db.LoadDataTable("SELECT * FROM APPMGR WHERE [VIEWNAME]=@PARAM0", False, assemblyName & "." & viewName)
        If rows.Rows.Count = 0 Then Throw New ArgumentException("There is no view " & assemblyName & "." & viewName)
        Dim row As DataRow = rows.Rows(0)
        ' The header row is chosen as in GetModuleRights; its PROGDIR, else its MENU, names the
        ' module folder, and with no header row the folder stays "".
        Dim moduleRow As DataTable = db.LoadDataTable("SELECT TOP 1 [MENU],[PROGDIR] FROM APPMGR WHERE [MODULE]=@PARAM0 AND ([FUNCTION]='0' OR [FUNCTION]='1') ORDER BY [FUNCTION] DESC", False, GetStr(row("MODULE")))
        Dim moduleFolder As String = ""
        If moduleRow.Rows.Count > 0 Then
            moduleFolder = GetStr(moduleRow.Rows(0)("PROGDIR"))
            If moduleFolder = "" Then moduleFolder = GetStr(moduleRow.Rows(0)("MENU"))
        End If
        ' An empty PROGDIR on the view row lets LoadAssembly build the folder from ViewsPath and
        ' moduleFolder; afterwards asmDir holds the folder actually used.
        Dim asmDir As String = GetStr(row("PROGDIR"))
        ' The class is frm<assemblyName> whatever viewName is, so views sharing an assembly get
        ' the same form class and differ only by their item properties; that class must also
        ' implement IRKbaseItemObject, or the next cast throws.
        Dim view As Form = CType(LoadAssembly(moduleFolder, assemblyName, False, asmDir).CreateInstance(assemblyName & ".frm" & assemblyName), Form)
        Dim item As IRKbaseItemObject = CType(view, IRKbaseItemObject)
        item.Connection = DataConnection
        For Each column As DataColumn In rows.Columns
            ' Every APPMGR column is copied under its own name; the type name given is the value's
            ' own, so a NULL column always becomes "".
            item.ItemProperties.Add(SafeGetDBNull(row(column), row(column).GetType.Name), column.ColumnName)
        Next
        ' These two keys are added after the columns, so they replace any column with the same
        ' name compared without case; ASMDIR holds the resolved folder even when the row's PROGDIR
        ' was empty.
        item.ItemProperties.Add(asmDir, "ASMDIR")
        item.ItemProperties.Add(moduleFolder, "ModuleDir")
        view.Name = GetStr(row("VIEWNAME"))
        Return view
    End Function

    ''' <summary>Opens the topic of the help file beside the program.</summary>
    Public Shared Sub ShowHelp(ByVal frm As Control, ByVal topic As String)
        ' The topic is looked up as a topic id in RedKey.chm in the program's folder.
        Help.ShowHelp(frm, Path.Combine(Application.StartupPath, "RedKey.chm"), HelpNavigator.TopicId, topic)
    End Sub
#End Region
End Class
