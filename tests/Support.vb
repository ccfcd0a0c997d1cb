Imports System.Reflection
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.DatabaseServices
Imports Npgsql
Imports TORTERIO.DralaTro

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Reads the stand-in databases back, runs plug-in code as the host does with a fresh shared
''' connection, and collects the message boxes, open windows and command-line output it shows.
''' </summary>
Public Module Support
    Public Const SqlConn As String = "Server=127.0.0.1;Database=ZALSAVEX_RAUMPLANUNG;UID=%USER%;PWD=%PWD%;"
    Public Const OraConn As String = "Data Source=ORAC;User Id=%USER%;Password=%PWD%"
    Public Const Pwd As String = "<password>"

    Public Function Query(oracle As Boolean, sql As String) As List(Of DataRow)
        Dim t As New DataTable
        Using conn As New NpgsqlConnection(If(oracle, "Host=127.0.0.1;Database=orac;Username=FLTEST", "Host=127.0.0.1;Database=ZALSAVEX_RAUMPLANUNG;Username=sa") & ";Password=" & Pwd)
            Call New NpgsqlDataAdapter(sql, conn).Fill(t)
        End Using
        Return t.Rows.Cast(Of DataRow).ToList
    End Function

    ''' <summary>
    ''' Runs act in a second of its own (DATEFROM is to the second). Each message box is closed at
    ''' once and its text returned; other open windows are returned as "name: texts of controls".
    ''' </summary>
    Public Function Run(act As Action, Optional ByRef commandLine As String = Nothing) As List(Of String)
        ' Mono's settings provider reads no .config where there is no entry assembly, as in the test
        ' runner's domain, so the host's applicationSettings are handed to My.Settings here.
        Dim settings As Configuration.ApplicationSettingsBase = GetType(cMain).Assembly.GetType("TORTERIO.DralaTro.My.MySettings").GetProperty("Default").GetValue(Nothing)
        For Each setting As Configuration.SettingElement In CType(Configuration.ConfigurationManager.GetSection("applicationSettings/TORTERIO.DralaTro.My.MySettings"), Configuration.ClientSettingsSection).Settings
            settings(setting.Name) = setting.Value.ValueXml.InnerText
        Next
        GetType(cMain).GetField("SpatialDB", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
        Threading.Thread.Sleep(1000 - Now.Millisecond)
        Dim shown As New List(Of String)
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
                                       Dim text As FieldInfo = f.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                       If text Is Nothing Then
                                           shown.Add(f.Name & ": " & String.Join(" ", f.Controls.Cast(Of Control).Select(Function(c) c.Text).Where(Function(t) t <> "")))
                                       Else
                                           shown.Add(CStr(text.GetValue(f)))
                                           f.Close()
                                       End If
                                   Next
                               End Sub
        Dim out As New IO.StringWriter
        Dim oldOut As IO.TextWriter = Console.Out
        Console.SetOut(out)
        timer.Start()
        Try
            act()
        Finally
            timer.Stop()
            Console.SetOut(oldOut)
            Application.OpenForms.Cast(Of Form).ToList.ForEach(Sub(f) f.Close())
        End Try
        commandLine = out.ToString
        Return shown
    End Function

    ''' <summary>The current entities of model space as elements to save, all with IntID id.</summary>
    Public Function Elements(db As Database, id As String, Optional atts As NameValueCollection = Nothing) As List(Of TORTERIODarstElement)
        Using tr As Transaction = db.TransactionManager.StartTransaction
            Dim ms As BlockTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(tr, db, OpenMode.ForRead)
            Return ms.Cast(Of ObjectId).Select(Function(oid) New TORTERIODarstElement(id, oid, False, atts)).ToList
        End Using
    End Function
End Module
