''' <summary>
''' Office's part of the host example: it reads the add-in's ribbon XML, calls the add-in's
''' callbacks by name as Office does, and prints the ribbon it would draw.
''' </summary>
Public Class OfficeRibbon
    Implements IRibbonUI

    ''' <summary>
    ''' The object returned by CreateRibbonExtensibilityObject; every callback named in the XML is
    ''' reached on it late-bound through CallByName, so a callback it lacks fails only when Office
    ''' here first calls it.
    ''' </summary>
    Public ReadOnly AddIn As Object
    Private ReadOnly m_objXml As XElement
    ''' <summary>
    ''' Pressed state of each toggleButton by id; an id never clicked counts as not pressed, so its
    ''' first click passes True and the second False.
    ''' </summary>
    Private ReadOnly m_objPressed As New Dictionary(Of String, Boolean)
    ''' <summary>
    ''' Filled by Invalidate from the getVisible callbacks, keyed by id or idMso; tests read it to
    ''' see which tabs the add-in shows.
    ''' </summary>
    Public ReadOnly Visible As New Dictionary(Of String, Boolean)
    Public Property ActiveTab As String

    Public Sub New(ByVal objAddIn As IRibbonExtensibility)
        AddIn = objAddIn
        ' The ribbon id is always "Microsoft.Excel.Workbook", and XML that does not parse throws
        ' out of this constructor.
        m_objXml = XElement.Parse(objAddIn.GetCustomUI("Microsoft.Excel.Workbook"))
        ' onLoad gets this object as the add-in's IRibbonUI before any image or visibility is
        ' asked, so the add-in can keep it and call Invalidate or ActivateTab later.
        CallByName(AddIn, m_objXml.@onLoad, CallType.Method, Me)
        For Each objElement As XElement In m_objXml.Descendants()
            Dim strImage As String = ""
            If objElement.@getImage IsNot Nothing Then
                ' The getImage result is used as a Bitmap; its size prints as, for example, "
                ' image 32x32", which the tests count.
                Dim objImage As System.Drawing.Bitmap = CallByName(AddIn, objElement.@getImage, CallType.Method, New RibbonControl(objElement))
                strImage = String.Format(" image {0}x{1}", objImage.Width, objImage.Height)
            End If
            Select Case objElement.Name.LocalName
                Case "tab"
                    ' A built-in tab has no id, so its idMso is printed instead.
                    Console.WriteLine("Office: tab {0} '{1}'", If(objElement.@id, objElement.@idMso), objElement.@label)
                Case "button", "toggleButton"
                    Console.WriteLine("Office:   {0} {1} '{2}'{3} onAction {4} tag '{5}'", objElement.Name.LocalName, objElement.@id, objElement.@label, strImage, objElement.@onAction, objElement.@tag)
            End Select
        Next
        ' Asked last, so every getVisible is answered once at load, after onLoad.
        Invalidate()
    End Sub

    ''' <summary>Asks every getVisible callback again.</summary>
    Public Sub Invalidate() Implements IRibbonUI.Invalidate
        For Each objElement As XElement In m_objXml.Descendants().Where(Function(e) e.@getVisible IsNot Nothing)
            Dim objControl As New RibbonControl(objElement)
            Visible(objControl.Id) = CallByName(AddIn, objElement.@getVisible, CallType.Method, objControl)
            Console.WriteLine("Office: {0} {1}", objControl.Id, If(Visible(objControl.Id), "visible", "hidden"))
        Next
    End Sub

    ''' <summary>Fails for an id that is not a tab of the loaded XML, as Office does.</summary>
    Public Sub ActivateTab(ByVal ControlID As String) Implements IRibbonUI.ActivateTab
        ' Only tabs with an id can be activated; a built-in tab named by idMso makes this throw.
        If Not m_objXml.Descendants().Any(Function(e) e.Name.LocalName = "tab" AndAlso e.@id = ControlID) Then
            Throw New ArgumentException("No tab '" & ControlID & "' on the ribbon.")
        End If
        ActiveTab = ControlID
        Console.WriteLine("Office: tab '{0}' activated", ControlID)
    End Sub

    ''' <summary>Calls the control's onAction callback, as a click does; a toggle's gets its pressed state.</summary>
    Public Sub Click(ByVal strId As String)
        ' Only the first element with that id and an onAction counts, so tabs, groups and unknown
        ' ids print a line and do nothing.
        Dim objElement As XElement = m_objXml.Descendants().FirstOrDefault(Function(e) e.@id = strId AndAlso e.@onAction IsNot Nothing)
        If objElement Is Nothing Then
            Console.WriteLine("Office: no control '{0}' to click", strId)
            Return
        End If
        Console.WriteLine("Office: '{0}' clicked", strId)
        If objElement.Name.LocalName = "toggleButton" Then
            ' Flips the stored state: absent or False becomes True, True becomes False.
            m_objPressed(strId) = Not (m_objPressed.ContainsKey(strId) AndAlso m_objPressed(strId))
            CallByName(AddIn, objElement.@onAction, CallType.Method, New RibbonControl(objElement), m_objPressed(strId))
        Else
            CallByName(AddIn, objElement.@onAction, CallType.Method, New RibbonControl(objElement))
        End If
    End Sub
End Class

Public Class RibbonControl
    Implements IRibbonControl

    Public ReadOnly Property Id As String Implements IRibbonControl.Id
    Public ReadOnly Property Tag As String Implements IRibbonControl.Tag

    Public Sub New(ByVal strId As String, ByVal strTag As String)
        Id = strId
        Tag = strTag
    End Sub

    Public Sub New(ByVal objElement As XElement)
        ' A built-in control has no id, so its idMso is its Id; a missing tag becomes "" rather
        ' than Nothing.
        Me.New(If(objElement.@id, objElement.@idMso), If(objElement.@tag, ""))
    End Sub
End Class
