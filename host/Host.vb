''' <summary>
''' The host example: it opens the workbooks that the add-in names in the Excel stand-in, creates
''' the add-in's ThisWorkbook there, draws its ribbon and clicks a control for each id it reads,
''' one a line. The add-in's messages are printed and closed, as a person would read and close them.
''' </summary>
Public Module Host
    ''' <summary>A person's pace: each click's background work ends before the next click.</summary>
    Public Const CLICK_PAUSE As Integer = 2000
    Public ReadOnly Messages As New List(Of String)
    Private m_objWatcher As Thread

    Public Sub Main(ByVal args() As String)
        Dim objOffice As OfficeRibbon = Start(OpenWorkbooks(If(args.Length > 0, args(0), Environment.CurrentDirectory)))
        Dim strLine As String = Console.ReadLine()
        Do While strLine IsNot Nothing
            If strLine.Trim().Length > 0 Then ClickAndWait(objOffice, strLine.Trim())
            strLine = Console.ReadLine()
        Loop
    End Sub

    ''' <summary>
    ''' Opens the workbooks, sheets, named cells and macros that the ribbon names; BudgetLink.xls
    ''' tells the system folder. The Menu workbook is opened last, so it is the active one.
    ''' </summary>
    Public Function OpenWorkbooks(ByVal strSystemFolder As String) As Application
        Dim objApp As New Application()
        Open(objApp, "BudgetLink.xls", {"BudgetLink"}).Functions("GetSystemFolder") = Function() strSystemFolder
        Open(objApp, "01. CaPS Budget Builder.xlsm", {"Budget PL", "Budget BS", "Activity Summary"}, "CreateBudget", "ImportBudget", "RestoreBudget").AddSheet("Review Budgets", "ReviewFrequency", "ReviewType")
        Open(objApp, "01. Performance Reports.xlsm", {"Performance"}, "ShowPerformanceReports", "ShowDashboard")
        Open(objApp, "02. Forecasting Reports.xlsm", {"Forecasting"}, "ShowForecastingReports")
        Open(objApp, "03. Analysis Reports.xlsm", {"Analysis"})
        Open(objApp, "04. Charts.xlsm", {"Charts"})
        Open(objApp, "05. WASF Budget Builder.xlsm", {"WASF Budget"})
        Open(objApp, "Menu.xlsm", {"Menu", "Data Files", "Modify Data", "Income Drivers", "Logic Sets"}, "ShowLicense", "ShowOptions", "GetData", "ManageAllocations", "ManageAscriptions", "ManageCashConversion", "ManageServiceUnits")
        Return objApp
    End Function

    Private Function Open(ByVal objApp As Application, ByVal strName As String, ByVal strSheets() As String, ByVal ParamArray strMacros() As String) As Workbook
        Dim objWorkbook As Workbook = objApp.Workbooks.Open(strName)
        For Each strSheet As String In strSheets
            objWorkbook.AddSheet(strSheet)
        Next
        For Each strMacro As String In strMacros
            ' The macros' own work (their dialogues) is the workbooks' VBA, which is not here.
            objWorkbook.Macros(strMacro) = Sub() Console.WriteLine("Excel: macro '{0}' ends", strMacro)
        Next
        Return objWorkbook
    End Function

    ''' <summary>Creates the add-in's workbook customization in that Excel and loads its ribbon.</summary>
    Public Function Start(ByVal objApp As Application) As OfficeRibbon
        If m_objWatcher Is Nothing Then
            m_objWatcher = New Thread(AddressOf CloseMessages)
            m_objWatcher.IsBackground = True
            m_objWatcher.Start()
        End If
        Dim objWorkbook As New MelbeTia.CaPS.Ribbon.ThisWorkbook(objApp)
        Return New OfficeRibbon(objWorkbook.CreateRibbonExtensibilityObject())
    End Function

    Public Sub ClickAndWait(ByVal objOffice As OfficeRibbon, ByVal strId As String)
        objOffice.Click(strId)
        Thread.Sleep(CLICK_PAUSE)
    End Sub

    ''' <summary>Prints each message box that the add-in opens, with its text, and closes it.</summary>
    Private Sub CloseMessages()
        Do
            Thread.Sleep(100)
            Try
                For Each objForm As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().ToArray()
                    Dim objText As Reflection.FieldInfo = objForm.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                    Dim strMessage As String = objForm.Text & ": " & If(objText Is Nothing, "", CStr(objText.GetValue(objForm)))
                    Console.WriteLine("Message: " & strMessage)
                    SyncLock Messages
                        Messages.Add(strMessage)
                    End SyncLock
                    objForm.Invoke(Sub() objForm.Close())
                Next
            Catch ex As InvalidOperationException
                ' The list of open forms changed while it was read: read it again.
            End Try
        Loop
    End Sub
End Module
