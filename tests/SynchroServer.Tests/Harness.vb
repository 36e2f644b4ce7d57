Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Threading
Imports SynchroServer

''' <summary>
''' What the tests share: one UI thread for the program's forms, the exe config and log beside the
''' program, the tables behind the SQL Server stand-in (stubs/standin.sh start), and the clock.
''' </summary>
Friend Module Harness

    Public Const ConnectionString As String = "Data Source = 127.0.0.1;Initial Catalog = SynchroServer;User ID = sa;Password = standin"
    Public ReadOnly Folder As String = OnUi(Function() SynchroServer.My.MyProject.Application.Info.DirectoryPath)
    Public ReadOnly Work As String = Path.Combine(Path.GetTempPath(), "synchroserver-tests")
    Public ReadOnly WatchFolder As String = Path.Combine(Work, "watch")
    Public ReadOnly SendFolder As String = Path.Combine(Work, "send")
    Private ReadOnly AppDomainConfig As String = File.ReadAllText(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile)

    ''' <summary>Runs on the UI thread and waits; an exception there is thrown here.</summary>
    Public Sub OnUi(action As Action)
        OnUi(Function()
                 action()
                 Return True
             End Function)
    End Sub

    Public Function OnUi(Of T)(action As Func(Of T)) As T
        Return CType(Finish(Begin(action)), T)
    End Function

    ''' <summary>Starts on the UI thread without waiting, for a call that opens a modal dialog.</summary>
    Public Function Begin(Of T)(action As Func(Of T)) As IAsyncResult
        Return UiThread.Pump.BeginInvoke(action)
    End Function

    Public Function Begin(action As Action) As IAsyncResult
        Return UiThread.Pump.BeginInvoke(action)
    End Function

    ''' <summary>Waits for a call that Begin started; names the open forms if it does not end.</summary>
    Public Function Finish(call_ As IAsyncResult) As Object
        If Not call_.AsyncWaitHandle.WaitOne(60000) Then
            Throw New TimeoutException("The UI thread is still busy with: " & String.Join(", ", Application.OpenForms.Cast(Of Form)().Select(
                Function(f) f.GetType().Name & " " & CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)?.GetValue(f)))))
        End If
        Return UiThread.Pump.EndInvoke(call_)
    End Function

    ''' <summary>Closes every form and ends the UI thread, so that the runner can end.</summary>
    Public Sub Shutdown()
        OnUi(Sub()
                 DropForms()
                 UiThread.Pump.Dispose()
                 Application.ExitThread()
             End Sub)
    End Sub

    Public Sub WaitUntil(condition As Func(Of Boolean), what As String, Optional seconds As Integer = 30)
        Dim limit As Date = Date.UtcNow.AddSeconds(seconds)
        Do Until OnUi(condition)
            If Date.UtcNow > limit Then Throw New TimeoutException("Timed out waiting for " & what)
            Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>Waits for the open form of the given type and returns it.</summary>
    Public Function OpenForm(Of T As Form)() As T
        Dim found As T = Nothing
        WaitUntil(Function()
                      found = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) f.Visible)
                      Return found IsNot Nothing
                  End Function, GetType(T).Name)
        Return found
    End Function

    ''' <summary>Waits for a message box, answers it and returns its text.</summary>
    Public Function Answer(result As DialogResult) As String
        Dim box As Form = Nothing
        WaitUntil(Function()
                      box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso f.Visible)
                      Return box IsNot Nothing
                  End Function, "a message box")
        Dim text As String = CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
        OnUi(Sub() box.DialogResult = result)
        ' Mono leaves the closed box to its finalizer, whose Dispose can fail on that thread.
        WaitUntil(Function() Not box.Visible, "the message box to close")
        OnUi(Sub() box.Dispose())
        Return text
    End Function

    ''' <summary>
    ''' Writes the exe config beside the program from src/App.config as this run's AppDomain config
    ''' holds it (not from the file beside the program, which the program saves to), with the given appSettings.
    ''' </summary>
    Public Sub WriteConfig(ParamArray settings As String())
        Dim config As New Xml.XmlDocument()
        config.LoadXml(AppDomainConfig)
        Dim values As New Dictionary(Of String, String) From {{"WatchFolder", WatchFolder}, {"TXFolder", SendFolder}}
        For Each setting As String In settings
            values(setting.Split("="c)(0)) = setting.Substring(setting.IndexOf("="c) + 1)
        Next
        For Each pair As KeyValuePair(Of String, String) In values
            CType(config.SelectSingleNode("//appSettings/add[@key='" & pair.Key & "']"), Xml.XmlElement).SetAttribute("value", pair.Value)
        Next
        config.Save(Path.Combine(Folder, ConfigFile))
    End Sub

    Public Function ReadConfig(key As String) As String
        Dim config As New Xml.XmlDocument()
        config.Load(Path.Combine(Folder, ConfigFile))
        Return config.SelectSingleNode("//appSettings/add[@key='" & key & "']/@value").Value
    End Function

    ''' <summary>Puts back the config that ConfigurationManager reads in this AppDomain.</summary>
    Public Sub RestoreAppDomainConfig()
        File.WriteAllText(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile, AppDomainConfig)
        Configuration.ConfigurationManager.RefreshSection("appSettings")
        Configuration.ConfigurationManager.RefreshSection("connectionStrings")
    End Sub

    Public Function Log() As String
        Return If(File.Exists(logFileName), File.ReadAllText(logFileName, Text.Encoding.Default), String.Empty)
    End Function

    Public Function Sql(statement As String) As Integer
        Using connection As New SqlConnection(ConnectionString)
            connection.Open()
            Using command As New SqlCommand(statement, connection)
                Return command.ExecuteNonQuery()
            End Using
        End Using
    End Function

    Public Function Query(statement As String) As DataTable
        Dim table As New DataTable()
        Using adapter As New SqlDataAdapter(statement, ConnectionString)
            adapter.Fill(table)
        End Using
        Return table
    End Function

    ''' <summary>
    ''' Empty tables, then the given stations, the ZIP password "zip-pw", one election day and
    ''' four-digit station codes; empty watch and send folders.
    ''' </summary>
    Public Sub Seed(stations As Integer)
        Sql("DELETE FROM 投票情報; DELETE FROM 投票区情報; DELETE FROM 汎用マスタ; DELETE FROM 選挙情報; DELETE FROM SENCOM;" &
            "INSERT INTO 投票区情報 SELECT generate_series(1, " & stations & ");" &
            "INSERT INTO 汎用マスタ (ID, CodeI, DataI, DataS) VALUES ('WKU00', 17, 1, 'zip-pw');" &
            "INSERT INTO 選挙情報 VALUES ('2026/12/20');" &
            "INSERT INTO SENCOM VALUES ('00', '02', '4');")
        For Each dir As String In {WatchFolder, SendFolder}
            If Directory.Exists(dir) Then Directory.Delete(dir, True)
            Directory.CreateDirectory(dir)
        Next
    End Sub

    ''' <summary>
    ''' Disposes the program's forms, open or hidden: Mono's finalizer thread fails on a form left to
    ''' it, and the runner then cannot end.
    ''' </summary>
    Private Sub DropForms()
        For Each open As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot UiThread.Pump).ToList()
            open.Dispose()
        Next
        SynchroServer.My.MyProject.Forms.DlgSet = Nothing
        SynchroServer.My.MyProject.Forms.DlgDBSet = Nothing
        SynchroServer.My.MyProject.Forms.シンクロ君サーバ = Nothing
        If SynchroServer.My.MyProject.Application.SplashScreen IsNot Nothing Then SynchroServer.My.MyProject.Application.SplashScreen.Dispose()
    End Sub

    ''' <summary>
    ''' Closes the forms of an earlier test and drops its dialogs, clears what the program keeps
    ''' between runs, and shows a new main form as the program does at start, without waiting for it.
    ''' </summary>
    Public Function StartMain() As IAsyncResult
        Return Begin(Function()
                         DropForms()
                         intPollsNum = 0
                         accessFolderCheckReq = False
                         bSystemEndFlg = False
                         bl受信監視処理中 = False
                         Dim main As シンクロ君サーバ = SynchroServer.My.MyProject.Forms.シンクロ君サーバ
                         main.Show()
                         Return main
                     End Function)
    End Function

    ''' <summary>
    ''' Waits until the main form that StartMain showed has loaded and made its first-activation
    ''' checks, raising its Activated event where the window manager has not, so that no check of
    ''' this test runs into the next one.
    ''' </summary>
    Public Function Ready(started As IAsyncResult) As シンクロ君サーバ
        Dim main As シンクロ君サーバ = CType(Finish(started), シンクロ君サーバ)
        WaitUntil(Function() main.tmr受信監視.Enabled, "the main form to load")
        Try
            WaitUntil(Function() Not accessFolderCheckReq, "the window manager to activate the main form", 5)
        Catch ex As TimeoutException
            OnUi(Sub() GetType(Form).GetMethod("OnActivated", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(main, {EventArgs.Empty}))
        End Try
        OnUi(Sub() Application.DoEvents())
        Return main
    End Function

    Public Function ShowMain() As シンクロ君サーバ
        Return Ready(StartMain())
    End Function

    ''' <summary>The colour of station n's cell, found as the program numbers them.</summary>
    Public Function Cell(main As シンクロ君サーバ, station As Integer) As Color
        Return OnUi(Function()
                        For Each row As DataGridViewRow In main.dgv投票所.Rows
                            For Each c As DataGridViewCell In row.Cells
                                If CStr(c.Value) = station.ToString() Then Return c.Style.BackColor
                            Next
                        Next
                        Throw New InvalidOperationException("no cell " & station)
                    End Function)
    End Function

    ''' <summary>
    ''' Puts the program's clock at the given hour of its day by giving this process a fixed local
    ''' time zone where it is that hour now. The zone is set in TimeZoneInfo's cache, not through
    ''' TZ: setenv while other threads read the environment can crash the process.
    ''' </summary>
    Public Sub SetHour(hour As Integer)
        Dim offset As Integer = (hour - Date.UtcNow.Hour + 36) Mod 24 - 12
        Dim cache As Object = GetType(TimeZoneInfo).GetField("s_cachedData", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing)
        cache.GetType().GetField("_localTimeZone", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(cache, TimeZoneInfo.CreateCustomTimeZone("test", TimeSpan.FromHours(offset), "test", "test"))
    End Sub

    Public Sub ResetClock()
        TimeZoneInfo.ClearCachedData()
    End Sub

End Module

<CollectionDefinition("program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of ProgramFixture)
End Class

''' <summary>Ends the UI thread after the last test of the collection.</summary>
Public Class ProgramFixture
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        Shutdown()
    End Sub
End Class

''' <summary>
''' The thread on which the tests make and drive every form, the program's included; it is a
''' class of its own so that Harness can start it while Harness itself is being set up.
''' </summary>
Friend NotInheritable Class UiThread

    Public Shared ReadOnly Pump As Form = Start()

    Private Shared Function Start() As Form
        Dim created As Form = Nothing
        Dim ready As New ManualResetEvent(False)
        Dim thread As New Thread(Sub()
                                     created = New Form()
                                     created.Handle.ToInt64()
                                     ready.Set()
                                     Application.Run()
                                 End Sub)
        thread.SetApartmentState(ApartmentState.STA)
        thread.IsBackground = True
        thread.Start()
        ready.WaitOne()
        Return created
    End Function

End Class
