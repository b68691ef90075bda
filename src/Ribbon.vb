Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports System.Drawing
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Resources
Imports System.Reflection

<ComVisible(True)>
Partial Public Class Ribbon
    Implements Microsoft.Office.Core.IRibbonExtensibility

#Region "Private Constants"
    Private Const TAB_ID_NONE As String = ""
    ''' <summary>
    ''' Tab ids passed to IRibbonUI.ActivateTab; they must equal the custom tab ids in the embedded
    ''' Ribbon XML, or activation fails. ActivateTab ignores such a failure, and the delayed thread
    ''' retries and then gives up.
    ''' </summary>
    Private Const TAB_ID_SETUP As String = "tabSetup"
    Private Const TAB_ID_MANAGE As String = "tabManage"
    Private Const TAB_ID_BUILD As String = "tabBuild"
    Private Const TAB_ID_REPORT As String = "tabReport"
#End Region

#Region "Private Fields"
    ''' <summary>
    ''' Set by Ribbon_Load and used for every Invalidate and ActivateTab call, so it is Nothing
    ''' until Office has loaded the ribbon.
    ''' </summary>
    Private m_objRibbon As Microsoft.Office.Core.IRibbonUI
    ''' <summary>
    ''' Read by GetVisible and flipped by ShowHideExcelTabs; it starts False, so controls bound to
    ''' GetVisible are hidden when the ribbon first loads.
    ''' </summary>
    Private m_bolShowExcelRibbon As Boolean = False
    ''' <summary>
    ''' Pending tab for DelayedRibbonActivateThread, which sets it to empty when it finishes;
    ''' DelayedRunMacroThread polls for that empty value before it runs its macro.
    ''' </summary>
    Private m_strScheduledTab As String
    ''' <summary>
    ''' These fields carry values from a Schedule method to the background thread it starts. Each
    ''' holds one pending value, so scheduling again before the thread reads it replaces the earlier
    ''' value.
    ''' </summary>
    Private m_strScheduledReviewBudgetsParameters As String
    Private m_strScheduledSheet As String
    ''' <summary>
    ''' Workbook names that count as already active when a scheduled macro is about to run.
    ''' </summary>
    Private m_strScheduledWorkbooks() As String
    Private m_strScheduledMacro As String
#End Region

#Region "IRibbonExtensibility Members"
    ''' <summary>
    ''' Office calls this to get the ribbon definition; the XML comes from an embedded resource, and
    ''' Nothing is returned when no resource name matches.
    ''' </summary>
    Public Function GetCustomUI(ByVal ribbonID As String) As String Implements IRibbonExtensibility.GetCustomUI
        ' Get Ribbon Custom UI XML
        Return GetResourceText("MelbeTia.CaPS.Ribbon.Ribbon.xml")
    End Function
#End Region

#Region "Ribbon Button Images"

    ''' <summary>
    ''' Each getter below is a getImage callback that returns a bitmap from the project resources;
    ''' the control argument is not used.
    ''' </summary>
    Public Function GetImageAccrualReportsFortnight(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.AccrualReportsFortnight
    End Function

    Public Function GetImageAccrualReportsMonth(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.AccrualReportsMonth
    End Function

    Public Function GetImageAccrualReportsQuarter(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.AccrualReportsQuarter
    End Function

    Public Function GetImageAccrualReportsWeek(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.AccrualReportsWeek
    End Function

    Public Function GetImageAccrualReportsYear(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.AccrualReportsYearly
    End Function

    Public Function GetImageActivitySummary(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.ActivitySummary
    End Function

    Public Function GetImageBudgetBS(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.BudgetBS
    End Function

    Public Function GetImageBudgetImport(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.BudgetImport
    End Function

    Public Function GetImageBudgetPL(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.BudgetPL
    End Function

    Public Function GetImageBudgetRestore(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.BudgetRestore
    End Function

    Public Function GetImageCashReportsFortnight(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.CashReportsFortnight
    End Function

    Public Function GetImageCashReportsMonth(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.CashReportsMonth
    End Function

    Public Function GetImageCashReportsQuarter(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.CashReportsQuarter
    End Function

    Public Function GetImageCashReportsWeek(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.CashReportsWeek
    End Function

    Public Function GetImageCashReportsYear(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.CashReportsYear
    End Function

    Public Function GetImageCreateBudget(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.CreateBudget
    End Function

    Public Function GetImageExcel(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.Excel
    End Function

    Public Function GetImageGetData(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.GetData
    End Function

    Public Function GetImageHelpLinks(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.HelpLinks
    End Function

    Public Function GetImageHelpSupport(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.HelpSupport
    End Function

    Public Function GetImageHelpUserGuide(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.HelpUserGuide
    End Function

    Public Function GetImageHelpGettingStartedGuide(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.HelpGettingStartedGuide
    End Function

    Public Function GetImageHelpSystemAdmin(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.HelpSystemAdmin
    End Function

    Public Function GetImageManageAllocations(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.ManageAllocations
    End Function

    Public Function GetImageManageAscriptions(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.ManageAscriptions
    End Function

    Public Function GetImageManageCashConversion(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.ManageCashConversion
    End Function

    Public Function GetImageManageDataFiles(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.ManageDataFiles
    End Function

    Public Function GetImageManageIncomeDrivers(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.ManageIncomeDrivers
    End Function

    Public Function GetImageManageLicense(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.ManageLicense
    End Function

    Public Function GetImageManageLogicSets(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.ManageLogicSets
    End Function

    Public Function GetImageManageOptions(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.ManageOptions
    End Function

    Public Function GetImageManageServiceUnits(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.ManageServiceUnits
    End Function

    Public Function GetImageModifyData(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.ModifyData
    End Function

    Public Function GetImageReportsAnalysis(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.ReportsAnalysis
    End Function

    Public Function GetImageReportsCharts(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.ReportsCharts
    End Function

    Public Function GetImageReportsDashboard(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.ReportsDashboard
    End Function

    Public Function GetImageReportsForecasting(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.ReportsForecasting
    End Function

    Public Function GetImageReportsPerformance(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.ReportsPerformance
    End Function

    Public Function GetImageVersionControl(ByVal control As IRibbonControl) As Bitmap
        Return My.Resources.VersionControl
    End Function
#End Region

#Region "Ribbon Button Callbacks"
    ''' <summary>
    ''' onLoad callback; it keeps the IRibbonUI handle that later Invalidate and ActivateTab calls
    ''' need.
    ''' </summary>
    Public Sub Ribbon_Load(ByVal ribbonUI As Microsoft.Office.Core.IRibbonUI)
        m_objRibbon = ribbonUI
    End Sub

    ''' <summary>
    ''' The control's Tag holds the macro name; it runs at once, with no workbook check and no tab
    ''' reselection.
    ''' </summary>
    Public Sub OnRunMacro(ByVal sender As Microsoft.Office.Core.IRibbonControl)
        RunMacro(sender.Tag)
    End Sub

    Public Sub OnRunMacro_Setup(ByVal sender As Microsoft.Office.Core.IRibbonControl)
        ' The macro is deferred. If the active workbook is not one of the listed names, the Menu
        ' sheet is shown first and the group's tab is reselected before the macro runs.
        ScheduleRunMacroEx(sender.Tag, TAB_ID_SETUP, {"Menu.xlsm"})
    End Sub

    Public Sub OnRunMacro_Manage(ByVal sender As Microsoft.Office.Core.IRibbonControl)
        ScheduleRunMacroEx(sender.Tag, TAB_ID_MANAGE, {"Menu.xlsm"})
    End Sub

    Public Sub OnRunMacro_Build(ByVal sender As Microsoft.Office.Core.IRibbonControl)
        ' Build macros accept either the Menu workbook or the budget builder workbook as the
        ' active workbook.
        ScheduleRunMacroEx(sender.Tag, TAB_ID_BUILD, {"Menu.xlsm", "01. CaPS Budget Builder.xlsm"})
    End Sub

    Public Sub OnRunMacro_Report(ByVal sender As Microsoft.Office.Core.IRibbonControl)
        ' Report macros accept the Menu workbook or any of the reporting workbooks as the active
        ' workbook.
        ScheduleRunMacroEx(sender.Tag, TAB_ID_REPORT, {"Menu.xlsm", "01. Performance Reports.xlsm", "02. Forecasting Reports.xlsm", "03. Analysis Reports.xlsm", "04. Charts.xlsm", "05. WASF Budget Builder.xlsm"})
    End Sub

    Public Sub OnShowNotImplemented(ByVal sender As Microsoft.Office.Core.IRibbonControl)
        ' Returns the user to the Menu sheet, then shows the message.
        ActivateSheet("Menu.xlsm\Menu")
        ShowNotImplemented()
    End Sub


    Public Sub OnShowHideExcelTabs(ByVal sender As Object, ByVal e As Object)
        ' The ribbon is rebuilt first, then the Menu sheet is shown, and the Setup tab is
        ' activated again through the delayed path.
        ShowHideExcelTabs()
        ActivateSheet("Menu.xlsm\Menu")
        ScheduleActivateTab(TAB_ID_SETUP)
    End Sub

    Public Sub OnShowWorksheet(ByVal sender As Microsoft.Office.Core.IRibbonControl)
        ' The Tag has the form "Workbook\Sheet"; the four empty strings mean no filter name and
        ' value pairs.
        ShowWorksheet(sender.Tag, "", "", "", "")
    End Sub

    Public Sub OnShowWorksheet_Setup(ByVal sender As Microsoft.Office.Core.IRibbonControl)
        ' Each variant shows the sheet, then reselects its own group's tab through the delayed
        ' path.
        ShowWorksheet(sender.Tag, "", "", "", "")
        ScheduleActivateTab(TAB_ID_SETUP)
    End Sub

    Public Sub OnShowWorksheet_Build(ByVal sender As Microsoft.Office.Core.IRibbonControl)
        ShowWorksheet(sender.Tag, "", "", "", "")
        ScheduleActivateTab(TAB_ID_BUILD)
    End Sub

    Public Sub OnShowWorksheet_Manage(ByVal sender As Microsoft.Office.Core.IRibbonControl)
        ShowWorksheet(sender.Tag, "", "", "", "")
        ScheduleActivateTab(TAB_ID_MANAGE)
    End Sub

    Public Sub OnShowWorksheet_Report(ByVal sender As Microsoft.Office.Core.IRibbonControl)
        ShowWorksheet(sender.Tag, "", "", "", "")
        ScheduleActivateTab(TAB_ID_REPORT)
    End Sub

    Public Sub OnShowFile(ByVal sender As Microsoft.Office.Core.IRibbonControl)
        ' The Tag is a path relative to the system folder that ShowFile looks up.
        ShowFile(sender.Tag)
    End Sub

    Public Sub OnShowFile_Setup(ByVal sender As Microsoft.Office.Core.IRibbonControl)
        ShowFile(sender.Tag)
        ' After the file opens, the Menu sheet and the Setup tab are activated together after a
        ' delay.
        ScheduleActivateSheet("Menu.xlsm\Menu", TAB_ID_SETUP)
    End Sub

    Public Sub OnShowURL(ByVal sender As Microsoft.Office.Core.IRibbonControl)
        ShowURL(sender.Tag)
    End Sub

    Public Sub OnShowURL_Setup(ByVal sender As Microsoft.Office.Core.IRibbonControl)
        ' Same pattern as OnShowFile_Setup, but the Tag is passed to the shell as a URL.
        ShowURL(sender.Tag)
        ScheduleActivateSheet("Menu.xlsm\Menu", TAB_ID_SETUP)
    End Sub

    Public Sub OnReviewBudget(ByVal sender As Microsoft.Office.Core.IRibbonControl)
        ' The Tag is "frequency,type" or just "frequency". It is handled after a delay, and the
        ' Build tab is reselected afterwards.
        ScheduleShowReviewBudgets(sender.Tag, TAB_ID_BUILD)
    End Sub

    ''' <summary>
    ''' getVisible callback; every control wired to it shares the single flag, so they all show or
    ''' hide together.
    ''' </summary>
    Public Function GetVisible(ByVal control As Microsoft.Office.Core.IRibbonControl) As Boolean
        ' Check see if in-built Excel Ribbon should be displayed (true)
        Return m_bolShowExcelRibbon
    End Function
#End Region

#Region "Sub Routines"
    ''' <summary>
    ''' Scans the manifest resource names in order and compares them case-insensitively, so any
    ''' capitalisation of the requested name matches. It returns the full text of the first match,
    ''' or Nothing when there is no match.
    ''' </summary>
    Private Shared Function GetResourceText(ByVal resourceName As String) As String
        Dim asm As Assembly = Assembly.GetExecutingAssembly()
        Dim resourceNames() As String = asm.GetManifestResourceNames()
        For i As Integer = 0 To resourceNames.Length - 1
            If String.Compare(resourceName, resourceNames(i), StringComparison.OrdinalIgnoreCase) = 0 Then
                ' The Using block disposes the reader, and with it the resource stream, even when
                ' it returns from inside.
                Using resourceReader As StreamReader = New StreamReader(asm.GetManifestResourceStream(resourceNames(i)))
                    If resourceReader IsNot Nothing Then
                        Return resourceReader.ReadToEnd()
                    End If
                End Using
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Application.Run executes a macro by name in the open workbooks. A missing macro, or an error
    ''' raised inside the macro, ends in the same generic message.
    ''' </summary>
    Private Sub RunMacro(ByVal strMacro As String)
        ' Run Macro via name
        Try
            Dim objApp As Microsoft.Office.Interop.Excel.Application
            objApp = Globals.ThisWorkbook.Application
            objApp.Run(strMacro)
        Catch ex As Exception
            MsgBox("Failed to show dialogue.", MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Splits the tag at its first comma into the ReviewFrequency and ReviewType filters. For
    ''' example, "Monthly,Expense" sets the frequency to "Monthly" and the type to "Expense".
    ''' </summary>
    Private Sub ShowReviewBudgets(ByVal strTag As String)
        ' Activate Review Budgets worksheet with appropriate filters set'
        Dim intPos As Integer = strTag.IndexOf(",")
        ' A comma at index 0 fails this test, so a tag like ",X" goes to the next branch and the
        ' whole ",X" is used as the frequency.
        If intPos > 0 Then
            Dim strReviewFrequency As String = strTag.Substring(0, intPos)
            ' Everything after the first comma is kept, so "A,B,C" gives the type "B,C".
            Dim strReviewType As String = strTag.Substring(intPos + 1)
            ShowWorksheet("01. CaPS Budget Builder.xlsm\Review Budgets", "ReviewFrequency", strReviewFrequency, "ReviewType", strReviewType)
        ElseIf strTag.Length > 0 Then
            ShowWorksheet("01. CaPS Budget Builder.xlsm\Review Budgets", "ReviewFrequency", strTag, "", "")
        Else
            ' An empty tag opens the sheet with no filters set.
            ShowWorksheet("01. CaPS Budget Builder.xlsm\Review Budgets", "", "", "", "")
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when it had to switch away: the active workbook matched none of the names,
    ''' so the Menu sheet was activated. It returns False when a listed workbook is already active,
    ''' or on error. Callers use the result to decide whether the tab and the macro must wait.
    ''' </summary>
    Private Function ActivateWorkbook(ByVal strWorkbooks() As String) As Boolean
        ' Activate Workbook from tag field
        Dim strWorkbook As String = ""
        Dim objApp As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim objActiveWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Try
            objApp = Globals.ThisWorkbook.Application
            objActiveWorkbook = objApp.ActiveWorkbook
            ' Screen updating and events are switched off while it checks and switches; the
            ' Finally turns both back on for every path.
            objApp.ScreenUpdating = False
            objApp.EnableEvents = False

            ' Check if active workbook is the required workbook'
            Dim bolActiveWorkbook As Boolean = False
            ' When there is no active workbook, nothing can match, so the code falls through to
            ' the Menu sheet.
            If Not (objActiveWorkbook Is Nothing) Then
                For Each strWorkbook In strWorkbooks
                    ' The names are compared in lower case, so an active "menu.XLSM" matches
                    ' "Menu.xlsm".
                    If objActiveWorkbook.Name.ToLower = strWorkbook.ToLower Then bolActiveWorkbook = True
                    If bolActiveWorkbook Then Exit For
                Next
            End If

            ' If not the active workbook, revert to Menu
            If Not bolActiveWorkbook Then
                ActivateSheet("Menu.xlsm\Menu")
                ' The result is True even when ActivateSheet itself reports no change.
                ActivateWorkbook = True
            Else
                ActivateWorkbook = False
            End If
        Catch ex As Exception
            ' If fail then show message'
            MsgBox("Failed to activate workbook.", MsgBoxStyle.Critical, "Error")
            ActivateWorkbook = False
        Finally
            objApp.ScreenUpdating = True
            objApp.EnableEvents = True
        End Try
    End Function

    ''' <summary>
    ''' Turns a "Workbook\Sheet" tag into an open workbook and worksheet and brings them to the
    ''' front. It returns True only when the active sheet actually changed; if the target is already
    ''' active, nothing happens.
    ''' </summary>
    Private Function ActivateSheet(ByVal strTag As String) As Boolean
        ' Check if active sheet is the required sheet'
        Dim strFolder As String = ""
        Dim strWorkbook As String = ""
        Dim strWorksheet As String = ""
        Dim objApp As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim objWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim objWorksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim objActiveWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim objActiveSheet As Object = Nothing
        ActivateSheet = False
        Try
            objApp = Globals.ThisWorkbook.Application
            objActiveWorkbook = objApp.ActiveWorkbook
            objActiveSheet = objApp.ActiveSheet
            ' ParseTag leaves the workbook and worksheet empty when the tag has no usable
            ' backslash or the folder lookup fails; in that case this method returns False without
            ' a message.
            ParseTag(objApp, strTag, strFolder, strWorkbook, strWorksheet)
            If strWorkbook.Length > 0 And strWorksheet.Length > 0 Then
                ' Workbooks.Item throws when the workbook is not open; the Catch shows the message,
                ' and the result stays False.
                objWorkbook = objApp.Workbooks.Item(strWorkbook)
                If Not (objWorkbook Is Nothing) Then
                    ' Sheets can return a chart sheet as well as a worksheet; a chart fails this
                    ' cast and also ends in the Catch.
                    objWorksheet = DirectCast(objWorkbook.Sheets(strWorksheet), Microsoft.Office.Interop.Excel.Worksheet)
                End If

                If Not (objWorkbook Is Nothing) And Not (objWorksheet Is Nothing) Then
                    If objWorksheet IsNot objActiveSheet Then
                        ' The target workbook's first window is made visible before activation.
                        ' The previous workbook's first window is hidden afterwards, so moving
                        ' from one workbook to another leaves only the target shown.
                        objWorkbook.Windows.Item(1).Visible = True
                        objWorkbook.Activate()
                        objWorksheet.Activate()
                        If (Not (objActiveWorkbook Is Nothing) AndAlso objWorkbook IsNot objActiveWorkbook) Then
                            objActiveWorkbook.Windows.Item(1).Visible = False
                        End If
                        ActivateSheet = True
                    Else
                        ActivateSheet = False
                    End If
                Else
                    ActivateSheet = False
                End If
            Else
                ActivateSheet = False
            End If
        Catch ex As Exception
            MsgBox("Failed to activate worksheet.", MsgBoxStyle.Critical, "Error")
        End Try
    End Function

    ''' <summary>
    ''' Brings the "Workbook\Sheet" of the tag to the front through ActivateSheet, then sets the
    ''' sheet's cell of each filter name that is not empty to that filter's value. A workbook that
    ''' is not open, or a sheet or cell that is not there, ends in the message.
    ''' </summary>
    Private Sub ShowWorksheet(ByVal strTag As String, ByVal strFilterName1 As String, ByVal strFilterValue1 As String, ByVal strFilterName2 As String, ByVal strFilterValue2 As String)
        ' Activate worksheet from tag field and set its filters'
        Dim strFolder As String = ""
        Dim strWorkbook As String = ""
        Dim strWorksheet As String = ""
        Dim objApp As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim objWorksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Try
            objApp = Globals.ThisWorkbook.Application
            ParseTag(objApp, strTag, strFolder, strWorkbook, strWorksheet)
            If strWorkbook.Length > 0 And strWorksheet.Length > 0 Then
                ' Workbooks.Item and Sheets throw before any sheet changes when the workbook is
                ' not open or has no such sheet.
                objWorksheet = DirectCast(objApp.Workbooks.Item(strWorkbook).Sheets(strWorksheet), Microsoft.Office.Interop.Excel.Worksheet)
                ActivateSheet(strTag)
                If strFilterName1.Length > 0 Then objWorksheet.Range(strFilterName1).Value = strFilterValue1
                If strFilterName2.Length > 0 Then objWorksheet.Range(strFilterName2).Value = strFilterValue2
            End If
        Catch ex As Exception
            MsgBox("Failed to show worksheet.", MsgBoxStyle.Critical, "Error")
        End Try
    End Sub


    ''' <summary>
    ''' Builds a full path from the system folder returned by GetSystemFolder in BudgetLink.xls,
    ''' adding a trailing backslash if needed, then the tag. For example, "Root" becomes "Root\",
    ''' and the tag "Help\Guide.pdf" gives "Root\Help\Guide.pdf".
    ''' </summary>
    Private Sub ShowFile(ByVal strTag As String)
        ' Open file referred to in tag field
        Dim strFolder As String = ""
        Dim objApp As Microsoft.Office.Interop.Excel.Application = Nothing
        Try
            objApp = Globals.ThisWorkbook.Application
            Dim objProcess As Process
            strFolder = CStr(objApp.Evaluate("BudgetLink.xls!GetSystemFolder()"))
            ' Add a final backslash (required scenario is command button in Setup workbook)'
            If strFolder.Substring(strFolder.Length - 1, 1) <> "\" Then strFolder = strFolder + "\"
            ' If backslash found then run file code (file name found)
            Dim intPos As Integer = strTag.LastIndexOf("\")
            ' A tag with no backslash, or with one only at index 0, opens nothing and shows no
            ' message.
            If intPos > 0 Then
                objProcess = New Process()
                objProcess.StartInfo.FileName = strFolder + strTag
                ' With default StartInfo on .NET Framework, Process.Start uses the shell, so a
                ' document opens in its associated application.
                objProcess.Start()
            End If
        Catch ex As Exception
            ' If fail then show message'
            MsgBox("Failed to open file.", MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' The tag goes to the shell unchanged, so a web address opens in the default browser; any
    ''' start failure shows the message.
    ''' </summary>
    Private Sub ShowURL(ByVal strTag As String)
        ' Open URL referred to in tag field
        Try
            Dim objProcess As Process
            objProcess = New Process()
            objProcess.StartInfo.FileName = strTag
            objProcess.Start()
        Catch ex As Exception
            ' If fail then show message'
            MsgBox("Failed to open URL.", MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Each call toggles the flag. Invalidate makes Office query all callbacks again, including
    ''' GetVisible, so the new value takes effect. This needs Ribbon_Load to have run first.
    ''' </summary>
    Private Sub ShowHideExcelTabs()
        ' Rebuild Ribbon (this avoids transition effect between normal view and print preview)'
        m_bolShowExcelRibbon = Not m_bolShowExcelRibbon
        m_objRibbon.Invalidate()
        ' Activate neutral tab while re-building Ribbon XML (this avoids error on re-entry to standard view)
        m_objRibbon.ActivateTab(TAB_ID_SETUP)
    End Sub

    Private Sub ShowNotImplemented()
        ' Informs user that function is not yet implemented'
        MsgBox("This functionality behind this button is not yet implemented.", MsgBoxStyle.Critical, "Not Implemented")
    End Sub

    Private Sub ShowNotCreated()
        ' Informs user that functionality erroneously wired to wrong button'
        MsgBox("The code for this button is not yet created.", MsgBoxStyle.Critical, "Not Created")
    End Sub

    ''' <summary>
    ''' When the Version string compares at or above "14.0", the tab is stored and a new background
    ''' thread activates it after a delay; otherwise it is activated at once. Every call starts its
    ''' own thread, and all of them share m_strScheduledTab.
    ''' </summary>
    Private Sub ScheduleActivateTab(ByVal strTab As String)
        ' Defers activation of tab of impacted ribbon due to macro run  (to avoid conflict)'
        Dim objApp As Microsoft.Office.Interop.Excel.Application = Nothing
        objApp = Globals.ThisWorkbook.Application
        If objApp.Version >= "14.0" Then
            m_strScheduledTab = strTab
            Dim objThread As Thread
            objThread = New Thread(AddressOf DelayedRibbonActivateThread)
            objThread.Start()
        Else
            ActivateTab(strTab)
        End If
    End Sub

    ''' <summary>
    ''' Each attempt sleeps 250 ms and then activates the tab. Success ends the loop; a failure
    ''' retries until 10 failures, which is about 2.5 s at most. Clearing the tab at the end lets a
    ''' waiting DelayedRunMacroThread continue.
    ''' </summary>
    Private Sub DelayedRibbonActivateThread()
        ' Defer Ribbon Activation until end of macro run'
        Const RETRY_TIMES As Integer = 10
        Dim bolRetry As Boolean
        Dim intTries As Integer = 0

        Do
            Try
                Thread.Sleep(250)
                ' With an empty tab, bolRetry keeps its initial False, so the loop ends after a
                ' single sleep.
                If m_strScheduledTab.Length > 0 Then
                    m_objRibbon.ActivateTab(m_strScheduledTab)
                    bolRetry = False
                End If
            Catch ex As Exception
                intTries += 1
                ' On the tenth failure intTries is 10, and 10 < 10 is False, so the loop stops.
                bolRetry = (intTries < RETRY_TIMES)
            End Try
        Loop While bolRetry
        m_strScheduledTab = ""
    End Sub

    Private Sub ActivateTab(ByVal strTab As String)
        ' Activate Ribbon Tab (ie. Ribbon ID)'
        Try
            ' An empty tab id is ignored, so callers can pass a cleared tab field safely.
            If strTab.Length > 0 Then
                m_objRibbon.ActivateTab(strTab)
            End If
        Catch ex As Exception
            ' No action (safer to forgo error messages as occur after Ribbon is gone)'
        End Try
    End Sub

    ''' <summary>
    ''' Stores the sheet and tab for the delayed thread. The immediate branch activates only the
    ''' sheet and leaves the ribbon tab as it is.
    ''' </summary>
    Private Sub ScheduleActivateSheet(ByVal strSheet As String, ByVal strTab As String)
        ' Defers activation of sheet and tab at same time as Ribbon XML refreshes'
        Dim objApp As Microsoft.Office.Interop.Excel.Application = Nothing
        objApp = Globals.ThisWorkbook.Application
        If objApp.Version >= "14.0" Then
            m_strScheduledSheet = strSheet
            m_strScheduledTab = strTab
            Dim objThread As Thread
            objThread = New Thread(AddressOf DelayedActivateSheetThread)
            objThread.Start()
        Else
            ActivateSheet(strSheet)
        End If
    End Sub

    ''' <summary>
    ''' After 250 ms, screen updating is switched off while the sheet changes; the Finally turns it
    ''' back on whenever the application was obtained. If the sheet really changed, the tab goes
    ''' through a further delayed thread; otherwise it is activated directly.
    ''' </summary>
    Private Sub DelayedActivateSheetThread()
        ' Defer sheet activation until end of macro run'
        Dim objApp As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim bolSuccess As Boolean
        Try
            Thread.Sleep(250)
            objApp = Globals.ThisWorkbook.Application
            objApp.ScreenUpdating = False
            bolSuccess = ActivateSheet(m_strScheduledSheet)
            m_strScheduledSheet = ""

            If bolSuccess And objApp.Version >= "14.0" Then
                ' Cannot activate ribbon tab at same time as sheet (1 second wait will do it)
                ScheduleActivateTab(m_strScheduledTab)
            Else
                ActivateTab(m_strScheduledTab)
                m_strScheduledTab = ""
            End If
        Catch ex As Exception
            ' No error message as fired frequently in debug process'
        Finally
            If Not (objApp Is Nothing) Then objApp.ScreenUpdating = True
        End Try
    End Sub

    ''' <summary>
    ''' Stores the macro for DelayedRunMacroThread, or runs it at once when the Version string
    ''' compares below "14.0".
    ''' </summary>
    Private Sub ScheduleRunMacro(ByVal strMacro As String)
        ' Defers run of a macro until later in a separate thread'
        Dim objApp As Microsoft.Office.Interop.Excel.Application = Nothing
        objApp = Globals.ThisWorkbook.Application
        If objApp.Version >= "14.0" Then
            ' Shift the sequence of operations by making relevant wait times longer (otherwise aysnchronous faulting'
            m_strScheduledMacro = strMacro
            Dim objThread As Thread
            objThread = New Thread(AddressOf DelayedRunMacroThread)
            objThread.Start()
        Else
            RunMacro(strMacro)
        End If
    End Sub

    ''' <summary>
    ''' The immediate branch checks the workbook and runs the macro one after the other, with no tab
    ''' handling.
    ''' </summary>
    Private Sub ScheduleRunMacroEx(ByVal strMacro As String, ByVal strTab As String, ByVal strWorkbooks() As String)
        ' Schedules run of a macro until after workbook is open (separate thread)'
        Dim objApp As Microsoft.Office.Interop.Excel.Application = Nothing
        objApp = Globals.ThisWorkbook.Application
        If objApp.Version >= "14.0" Then
            ' Shift the sequence of operations by making relevant wait times longer (otherwise aysnchronous faulting'
            m_strScheduledMacro = strMacro
            m_strScheduledTab = strTab
            m_strScheduledWorkbooks = strWorkbooks
            Dim objThread As Thread
            objThread = New Thread(AddressOf DelayedRunMacroExThread)
            objThread.Start()
        Else
            ActivateWorkbook(strWorkbooks)
            RunMacro(strMacro)
        End If
    End Sub
    ''' <summary>
    ''' Polls every 250 ms while a tab activation is pending. It stops when
    ''' DelayedRibbonActivateThread clears the tab, or after 20 polls (5 s). It then waits another
    ''' 250 ms and runs the macro, so the tab change comes before the macro.
    ''' </summary>
    Private Sub DelayedRunMacroThread()
        ' Defers run of a macro until after last ribbon refresh has occurred'
        Const RETRY_TIMES As Integer = 20
        Dim bolRetry As Boolean
        Dim intTries As Integer = 0
        Do
            Thread.Sleep(250)
            If m_strScheduledTab.Length > 0 Then
                intTries += 1
                bolRetry = (intTries < RETRY_TIMES)
            Else
                bolRetry = False
            End If
        Loop While bolRetry

        Try
            Thread.Sleep(250)
            RunMacro(m_strScheduledMacro)
            m_strScheduledMacro = ""
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' After 250 ms the workbook is checked. If the code had to switch to the Menu sheet, the tab
    ''' and the macro are each deferred again, and the macro thread waits for the tab thread. If a
    ''' listed workbook was already active, the pending tab is dropped and the macro runs directly
    ''' on this thread.
    ''' </summary>
    Private Sub DelayedRunMacroExThread()
        ' Defers run of a macro until after last ribbon refresh has occurred (and runs a workbook)'
        Dim objApp As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim bolWorkbookActivated As Boolean

        Try
            Thread.Sleep(250)
            objApp = Globals.ThisWorkbook.Application
            bolWorkbookActivated = ActivateWorkbook(m_strScheduledWorkbooks)
            ' Reset to a single empty name once it has been used.
            m_strScheduledWorkbooks = {""}
            If bolWorkbookActivated And objApp.Version >= "14.0" Then
                ' Cannot activate ribbon tab at same time as sheet (1 second wait will do it)
                ScheduleActivateTab(m_strScheduledTab)
                ScheduleRunMacro(m_strScheduledMacro)
            Else
                m_strScheduledTab = ""
                RunMacro(m_strScheduledMacro)
                m_strScheduledMacro = ""
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Stores the review parameters and the tab for DelayedShowReviewBudgetsThread; the immediate
    ''' branch shows the sheet without reselecting a tab.
    ''' </summary>
    Private Sub ScheduleShowReviewBudgets(ByVal strReviewBudgetsParameters As String, ByVal strTab As String)
        ' Defers call of ReviewBudgets VBA sub'
        Dim objApp As Microsoft.Office.Interop.Excel.Application = Nothing
        objApp = Globals.ThisWorkbook.Application
        If objApp.Version >= "14.0" Then
            m_strScheduledReviewBudgetsParameters = strReviewBudgetsParameters
            m_strScheduledTab = strTab
            Dim objThread As Thread
            objThread = New Thread(AddressOf DelayedShowReviewBudgetsThread)
            objThread.Start()
        Else
            ShowReviewBudgets(strReviewBudgetsParameters)
        End If
    End Sub

    ''' <summary>
    ''' After 250 ms, screen updating is switched off while the filtered sheet is shown, and the tab
    ''' is then reselected through another delayed thread. Any exception is ignored; the Finally
    ''' turns screen updating back on whenever the application was obtained.
    ''' </summary>
    Private Sub DelayedShowReviewBudgetsThread()
        ' Defer ReviewBudgets call until later (useful for Ribbon calls as ensure'
        Dim objApp As Microsoft.Office.Interop.Excel.Application = Nothing
        Try
            Thread.Sleep(250)
            'here all data is accurate so now activate the sheet'
            objApp = Globals.ThisWorkbook.Application
            objApp.ScreenUpdating = False
            ShowReviewBudgets(m_strScheduledReviewBudgetsParameters)
            m_strScheduledReviewBudgetsParameters = ""
            ScheduleActivateTab(m_strScheduledTab)
        Catch ex As Exception
            ' Window is being forced to wrong sheet thus generating error messages'
        Finally
            If Not (objApp Is Nothing) Then objApp.ScreenUpdating = True
        End Try
    End Sub

    ''' <summary>
    ''' Splits a tag at its last backslash into a workbook name and a sheet name. It also returns
    ''' the system folder with a trailing backslash. Any failure, including the folder lookup,
    ''' leaves the workbook and worksheet empty.
    ''' </summary>
    Private Sub ParseTag(ByVal objApp As Microsoft.Office.Interop.Excel.Application, ByVal strTag As String, ByRef strFolder As String, ByRef strWorkbook As String, ByRef strWorksheet As String)
        ' Get components of Worksheet tag used on ribbon Command Buttons'
        Try
            strFolder = CStr(objApp.Evaluate("BudgetLink.xls!GetSystemFolder()"))
            ' Add a final backslash (required scenario is command button in Setup workbook)'
            If strFolder.Substring(strFolder.Length - 1, 1) <> "\" Then strFolder = strFolder + "\"
            ' Find final backslash (after workbook name)'
            Dim intPos As Integer = strTag.LastIndexOf("\")
            ' If backslash found then extract workbook and worksheet from tag string'
            If intPos > 0 Then
                ' For example, "01. CaPS Budget Builder.xlsm\Review Budgets" gives the workbook
                ' "01. CaPS Budget Builder.xlsm" and the sheet "Review Budgets"; splitting at the
                ' last backslash keeps any earlier backslashes in the workbook part.
                strWorkbook = strTag.Substring(0, intPos)
                strWorksheet = strTag.Substring(intPos + 1)
            Else
                strWorkbook = ""
                strWorksheet = ""
            End If
        Catch ex As Exception
            strWorkbook = ""
            strWorksheet = ""
        End Try
    End Sub
#End Region

End Class
