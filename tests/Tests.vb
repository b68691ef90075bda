''' <summary>
''' The add-in's tests: each public Sub whose name starts with Test runs on newly opened workbooks,
''' with the add-in started by the host example. A failing test prints what the run printed.
''' </summary>
Public Module Tests
    ''' <summary>
    ''' State of the test being run; Main sets all four anew before each test, so tests share none
    ''' of them.
    ''' </summary>
    Private m_objApp As Application
    Private m_objOffice As OfficeRibbon
    Private m_objLog As IO.StringWriter
    Private m_strFolder As String

    Public Function Main() As Integer
        Dim objOut As IO.TextWriter = Console.Out
        Dim intPassed As Integer = 0
        Dim intFailed As Integer = 0
        ' Every public method whose name starts with Test runs, in whatever order reflection lists
        ' them, so no test may rely on another having run.
        For Each objTest As Reflection.MethodInfo In GetType(Tests).GetMethods().Where(Function(m) m.Name.StartsWith("Test"))
            m_objLog = New IO.StringWriter()
            ' Synchronized because the host's message thread writes to the console while the
            ' test's own code does.
            Console.SetOut(IO.TextWriter.Synchronized(m_objLog))
            Try
                ' Each test gets a new empty folder, which OpenWorkbooks hands to BudgetLink's
                ' GetSystemFolder.
                m_strFolder = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
                IO.Directory.CreateDirectory(m_strFolder)
                ' The message list lives in Host and outlives each test; clearing it keeps
                ' MessageShown to this test's messages.
                Host.Messages.Clear()
                m_objApp = Host.OpenWorkbooks(m_strFolder)
                m_objOffice = Host.Start(m_objApp)
                objTest.Invoke(Nothing, Nothing)
                intPassed += 1
                objOut.WriteLine("PASS " & objTest.Name)
            Catch ex As Exception
                intFailed += 1
                ' Invoke wraps what the test threw in another exception, so the inner one holds
                ' the Check text; the test's whole printed log follows.
                objOut.WriteLine("FAIL {0}: {1}{2}{3}", objTest.Name, If(ex.InnerException, ex).Message, vbLf, m_objLog)
            End Try
        Next
        Console.SetOut(objOut)
        Console.WriteLine("{0} passed, {1} failed", intPassed, intFailed)
        ' The process exit code is 1 when any test failed.
        Return If(intFailed = 0, 0, 1)
    End Function

    Private Sub Check(ByVal bolTrue As Boolean, ByVal strWhat As String)
        ' The exception ends the test; Main counts it as failed and prints strWhat.
        If Not bolTrue Then Throw New Exception(strWhat)
    End Sub

    ''' <summary>True when the run printed these lines in this order since the log was cleared.</summary>
    Private Function Printed(ByVal ParamArray strLines() As String) As Boolean
        Dim intPos As Integer = 0
        For Each strLine As String In strLines
            ' Each search starts where the previous line was found, so lines are in order but one
            ' printed line can match two equal arguments: in the log "x y", Printed("x", "y")
            ' finds x at 0 and y at 2, while Printed("y", "x") finds y at 2 and then no x from 2
            ' onward, so it is False.
            intPos = m_objLog.ToString().IndexOf(strLine, intPos)
            If intPos < 0 Then Return False
        Next
        Return True
    End Function

    Private Function Sheet(ByVal strWorkbook As String, ByVal strSheet As String) As Worksheet
        ' Sheets returns Object; late binding turns it into the Worksheet.
        Return m_objApp.Workbooks.Item(strWorkbook).Sheets(strSheet)
    End Function

    Private Function MessageShown(ByVal strMessage As String) As Boolean
        ' Locked because the host's message thread adds to the list while tests read it.
        SyncLock Host.Messages
            Return Host.Messages.Contains(strMessage)
        End SyncLock
    End Function

    ''' <summary>Calls a ribbon callback with a control of that tag, as Office does for a click.</summary>
    Private Sub CallWithTag(ByVal strCallback As String, ByVal strTag As String)
        ' Stands for a click on a control that has only this tag; the id is never looked at by the
        ' test. The pause matches ClickAndWait so the callback's background work ends first.
        CallByName(m_objOffice.AddIn, strCallback, CallType.Method, New RibbonControl("btnTest", strTag))
        Threading.Thread.Sleep(Host.CLICK_PAUSE)
    End Sub

    Public Sub TestRibbonLoadsItsTabsAndImages()
        Check(Printed("Office: tab tabSetup", "Office: tab tabManage", "Office: tab tabBuild", "Office: tab tabReport"), "the four tabs")
        ' Counts image lines in the load log: exactly 39 controls have a 32 by 32 image.
        Check(Text.RegularExpressions.Regex.Matches(m_objLog.ToString(), " image 32x32 ").Count = 39, "39 images")
        Check(Printed("Office: TabHome hidden"), "Excel's tabs hidden at first")
    End Sub

    Public Sub TestEveryActionHasItsCallback()
        ' Reads the XML straight from the add-in, then checks each onAction names a public method
        ' with one parameter, or two for a toggleButton, which also gets its pressed state.
        Dim objXml As XElement = XElement.Parse(CType(m_objOffice.AddIn, Microsoft.Office.Core.IRibbonExtensibility).GetCustomUI(""))
        For Each objElement As XElement In objXml.Descendants().Where(Function(e) e.@onAction IsNot Nothing)
            Dim objMethod As Reflection.MethodInfo = m_objOffice.AddIn.GetType().GetMethod(objElement.@onAction)
            Check(objMethod IsNot Nothing AndAlso objMethod.GetParameters().Length = If(objElement.Name.LocalName = "toggleButton", 2, 1), objElement.@onAction)
        Next
    End Sub

    Public Sub TestMacroButtonRunsItsMacro()
        Host.ClickAndWait(m_objOffice, "btnManageServiceUnits")
        Check(Printed("Excel: macro 'ManageServiceUnits' run in 'Menu.xlsm'"), "macro run")
        ' With the macro gone, Application.Run throws, and the add-in is expected to show its
        ' error message instead.
        m_objApp.Workbooks.Item("Menu.xlsm").Macros.Remove("ManageServiceUnits")
        Host.ClickAndWait(m_objOffice, "btnManageServiceUnits")
        Check(MessageShown("Error: Failed to show dialogue."), "message for a missing macro")
    End Sub

    Public Sub TestTabMacroButtonShowsMenuFirstUnlessListedWorkbookIsActive()
        Sheet("04. Charts.xlsm", "Charts").Activate()
        ' Clearing the log makes Printed see only this click's lines.
        m_objLog.GetStringBuilder().Clear()
        Host.ClickAndWait(m_objOffice, "btnGetData")
        Check(Printed("Excel: sheet 'Menu.xlsm\Menu' activated", "Office: tab 'tabManage' activated", "Excel: macro 'GetData' run"), "Menu, tab, then macro")
        Sheet("01. CaPS Budget Builder.xlsm", "Budget PL").Activate()
        m_objLog.GetStringBuilder().Clear()
        Host.ClickAndWait(m_objOffice, "btnCreateBudget")
        Check(Printed("Excel: macro 'CreateBudget' run"), "macro run")
        ' With a sheet of a listed workbook active, neither the Menu sheet nor any tab is shown
        ' before the macro.
        Check(Not Printed("Menu' activated") AndAlso Not Printed("Office: tab"), "nothing else shown")
    End Sub

    Public Sub TestExcelButtonShowsAndHidesExcelTabs()
        Sheet("04. Charts.xlsm", "Charts").Activate()
        Host.ClickAndWait(m_objOffice, "btnExcel")
        ' The first click of the toggle passes True.
        Check(m_objOffice.Visible("TabHome") AndAlso m_objOffice.ActiveTab = "tabSetup", "Excel's tabs shown, Setup tab active")
        Check(m_objApp.ActiveSheet.Name = "Menu", "Menu sheet shown")
        Host.ClickAndWait(m_objOffice, "btnExcel")
        Check(Not m_objOffice.Visible("TabHome"), "Excel's tabs hidden")
    End Sub

    Public Sub TestFileAndLinkButtonsHandTheirPathToTheShell()
        IO.Directory.CreateDirectory(IO.Path.Combine(m_strFolder, "Help"))
        ' The link is then found as a relative path under the current folder, because a double
        ' slash reads as a single one on this file system.
        IO.Directory.CreateDirectory(IO.Path.Combine(m_strFolder, "https:", "www.example.com"))
        Environment.CurrentDirectory = m_strFolder
        For Each strScript As String In {"Help/User Guide.pdf", "https:/www.example.com/links"}
            ' Each file is a shell script that appends the path it was started by to "ran", so
            ' what the add-in hands to the shell can be read back; this needs a Unix shell and
            ' chmod.
            IO.File.WriteAllText(IO.Path.Combine(m_strFolder, strScript), "#!/bin/sh" & vbLf & "echo ""$0"" >> ran" & vbLf)
            Process.Start("chmod", "+x """ & IO.Path.Combine(m_strFolder, strScript) & """").WaitForExit()
        Next
        Sheet("04. Charts.xlsm", "Charts").Activate()
        Host.ClickAndWait(m_objOffice, "btnHelpUserGuide")
        Host.ClickAndWait(m_objOffice, "btnHelpLinks")
        Dim strRan() As String = IO.File.ReadAllLines(IO.Path.Combine(m_strFolder, "ran"))
        Check(strRan(0) = m_strFolder & "/Help/User Guide.pdf", "file path: " & strRan(0))
        ' The path keeps the double slash as the add-in passed it, relative to the current folder.
        Check(strRan(1).EndsWith("/https://www.example.com/links"), "address: " & strRan(1))
        Check(m_objApp.ActiveSheet.Name = "Menu" AndAlso m_objOffice.ActiveTab = "tabSetup", "Menu sheet and Setup tab after the file")
    End Sub

    Public Sub TestNotImplementedButtonShowsMenuAndMessage()
        Sheet("04. Charts.xlsm", "Charts").Activate()
        Host.ClickAndWait(m_objOffice, "btnVersionControl")
        Check(m_objApp.ActiveSheet.Name = "Menu", "Menu sheet shown")
        Check(MessageShown("Not Implemented: This functionality behind this button is not yet implemented."), "message")
    End Sub

    Public Sub TestBelowVersion14ButtonActsAtOnce()
        m_objApp.Version = "12.0"
        Sheet("04. Charts.xlsm", "Charts").Activate()
        ' Click without the pause: below version 14 the Menu sheet and the macro must already be
        ' done when Click returns.
        m_objOffice.Click("btnGetData")
        Check(m_objApp.ActiveSheet.Name = "Menu" AndAlso Printed("Excel: macro 'GetData' run"), "Menu shown and macro run at once")
    End Sub

    Public Sub TestWorksheetButtonShowsSheetAndHidesPreviousWindow()
        Host.ClickAndWait(m_objOffice, "btnBudgetPL")
        Check(m_objApp.ActiveSheet Is Sheet("01. CaPS Budget Builder.xlsm", "Budget PL"), "sheet shown")
        Check(Not m_objApp.Workbooks.Item("Menu.xlsm").Windows.Item(1).Visible, "Menu's window hidden")
        ' After the sheet is shown, the add-in activates the Build tab again.
        Check(m_objOffice.ActiveTab = "tabBuild", "Build tab reselected")
    End Sub

    Public Sub TestReviewBudgetSetsItsFilters()
        Dim objReview As Worksheet = Sheet("01. CaPS Budget Builder.xlsm", "Review Budgets")
        Host.ClickAndWait(m_objOffice, "btnCashReportsMonth")
        Check(m_objApp.ActiveSheet Is objReview, "Review Budgets shown")
        Check(objReview.Range("ReviewFrequency").Value = "Monthly" AndAlso objReview.Range("ReviewType").Value = "Cash", "both filters")
        ' Clearing both filters lets the tagged call show that a tag with only a frequency sets
        ' the frequency and leaves the type empty.
        objReview.Range("ReviewFrequency").Value = Nothing
        objReview.Range("ReviewType").Value = Nothing
        CallWithTag("OnReviewBudget", "Weekly")
        Check(objReview.Range("ReviewFrequency").Value = "Weekly" AndAlso objReview.Range("ReviewType").Value Is Nothing, "frequency only")
    End Sub

    Public Sub TestWorksheetOfWorkbookNotOpenShowsMessage()
        ' The tag names Book\Sheet; Closed.xlsm was never opened, so finding the workbook throws
        ' and the add-in should show its message and leave the Menu as it was.
        CallWithTag("OnShowWorksheet", "Closed.xlsm\Sheet")
        Check(MessageShown("Error: Failed to show worksheet."), "message")
        Check(m_objApp.ActiveSheet.Name = "Menu" AndAlso m_objApp.Workbooks.Item("Menu.xlsm").Windows.Item(1).Visible, "no sheet changed")
    End Sub
End Module
