' Stand-in for Excel and its type library (Microsoft.Office.Interop.Excel), which can't be had here:
' it holds open workbooks with their sheets, first windows, named cells, macros and worksheet
' functions, does Excel's work on them plainly, and prints a line for each thing it does.
Namespace Microsoft.Office.Interop.Excel
    Public Class Application
        ''' <summary>
        ''' Settable in this stub, unlike Excel, where Version is read-only; the tests set it to
        ''' "12.0".
        ''' </summary>
        Public Property Version As String = "16.0"
        ''' <summary>
        ''' Plain flags with no effect in this stub, unlike Excel, which stops redrawing and raising
        ''' events while they are False.
        ''' </summary>
        Public Property ScreenUpdating As Boolean = True
        Public Property EnableEvents As Boolean = True
        Public Property ActiveWorkbook As Workbook
        Public ReadOnly Property Workbooks As New Workbooks(Me)

        Public ReadOnly Property ActiveSheet As Object
            Get
                If ActiveWorkbook Is Nothing Then Return Nothing
                Return ActiveWorkbook.ActiveSheet
            End Get
        End Property

        ''' <summary>
        ''' Runs the macro of that name ("Macro" or "Book!Macro") that an open workbook holds.
        ''' </summary>
        Public Sub Run(ByVal Macro As String)
            Dim intPos As Integer = Macro.LastIndexOf("!")
            Dim strName As String = Macro.Substring(intPos + 1)
            For Each objWorkbook As Workbook In Workbooks.Items
                If intPos < 0 OrElse String.Equals(objWorkbook.Name, Macro.Substring(0, intPos).Trim("'"c), StringComparison.OrdinalIgnoreCase) Then
                    If objWorkbook.Macros.ContainsKey(strName) Then
                        Console.WriteLine("Excel: macro '{0}' run in '{1}'", strName, objWorkbook.Name)
                        objWorkbook.Macros(strName)()
                        Return
                    End If
                End If
            Next
            Throw New COMException("Cannot run the macro '" & Macro & "'.")
        End Sub

        ''' <summary>
        ''' Evaluates a call of an open workbook's function, "Book!Function()", and returns its value.
        ''' </summary>
        Public Function Evaluate(ByVal Name As Object) As Object
            Dim strFormula As String = CStr(Name)
            Dim intPos As Integer = strFormula.LastIndexOf("!")
            Dim strFunction As String = strFormula.Substring(intPos + 1).Replace("()", "")
            ' Only a call of a function stored in a workbook's Functions works in this stub; Excel
            ' would evaluate any formula.
            Return Workbooks.Item(strFormula.Substring(0, intPos)).Functions(strFunction)()
        End Function
    End Class

    Public Class Workbooks
        Private ReadOnly m_objApplication As Application
        Friend ReadOnly Items As New List(Of Workbook)

        Friend Sub New(ByVal objApplication As Application)
            m_objApplication = objApplication
        End Sub

        ''' <summary>Throws when no open workbook has that name, as Excel does.</summary>
        Public Function Item(ByVal Index As String) As Workbook
            Dim objWorkbook As Workbook = Items.Find(Function(w) String.Equals(w.Name, Index, StringComparison.OrdinalIgnoreCase))
            If objWorkbook Is Nothing Then Throw New COMException("Subscript out of range: " & Index)
            Return objWorkbook
        End Function

        ''' <summary>Opens an empty workbook of that name, which becomes the active workbook.</summary>
        Public Function Open(ByVal Filename As String) As Workbook
            ' Opens no file in this stub, unlike Excel, which reads it from disk and fails when it
            ' is missing; the name is kept as given.
            Dim objWorkbook As New Workbook(m_objApplication, Filename)
            Items.Add(objWorkbook)
            m_objApplication.ActiveWorkbook = objWorkbook
            Return objWorkbook
        End Function
    End Class

    Public Class Workbook
        Private ReadOnly m_objApplication As Application
        Private ReadOnly m_objSheets As New List(Of Worksheet)
        Public ReadOnly Property Name As String
        Public ReadOnly Property Windows As New Windows(Me)
        Public Property ActiveSheet As Worksheet
        Public ReadOnly Macros As New Dictionary(Of String, Action)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Functions As New Dictionary(Of String, Func(Of Object))(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(ByVal objApplication As Application, ByVal strName As String)
            m_objApplication = objApplication
            Name = strName
        End Sub

        ''' <summary>Throws when the workbook has no sheet of that name, as Excel does.</summary>
        Public ReadOnly Property Sheets(ByVal Index As String) As Object
            Get
                Dim objSheet As Worksheet = m_objSheets.Find(Function(s) String.Equals(s.Name, Index, StringComparison.OrdinalIgnoreCase))
                If objSheet Is Nothing Then Throw New COMException("Subscript out of range: " & Index)
                Return objSheet
            End Get
        End Property

        ''' <summary>Adds a sheet with its named cells; the first sheet is the workbook's active one.</summary>
        Public Function AddSheet(ByVal strName As String, ByVal ParamArray strCellNames() As String) As Worksheet
            Dim objSheet As New Worksheet(Me, strName, strCellNames)
            m_objSheets.Add(objSheet)
            If ActiveSheet Is Nothing Then ActiveSheet = objSheet
            Return objSheet
        End Function

        Public Sub Activate()
            If m_objApplication.ActiveWorkbook Is Me Then Return
            m_objApplication.ActiveWorkbook = Me
            Console.WriteLine("Excel: workbook '{0}' activated", Name)
        End Sub
    End Class

    Public Class Worksheet
        Private ReadOnly m_objCells As New Dictionary(Of String, Range)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Property Parent As Workbook
        Public ReadOnly Property Name As String

        Friend Sub New(ByVal objWorkbook As Workbook, ByVal strName As String, ByVal strCellNames() As String)
            Parent = objWorkbook
            Name = strName
            For Each strCellName As String In strCellNames
                m_objCells.Add(strCellName, New Range(Me, strCellName))
            Next
        End Sub

        ''' <summary>The named cell; throws for a name the sheet does not have, as Excel does.</summary>
        Public ReadOnly Property Range(ByVal Cell1 As String) As Range
            Get
                ' Only the cell names given to AddSheet exist in this stub, unlike Excel, which
                ' also takes addresses such as A1.
                If Not m_objCells.ContainsKey(Cell1) Then Throw New COMException("Method 'Range' of object '_Worksheet' failed: " & Cell1)
                Return m_objCells(Cell1)
            End Get
        End Property

        Public Sub Activate()
            Parent.Activate()
            Parent.ActiveSheet = Me
            Console.WriteLine("Excel: sheet '{0}\{1}' activated", Parent.Name, Name)
        End Sub
    End Class

    Public Class Range
        Private ReadOnly m_objSheet As Worksheet
        Private ReadOnly m_strName As String
        Private m_objValue As Object

        Friend Sub New(ByVal objSheet As Worksheet, ByVal strName As String)
            m_objSheet = objSheet
            m_strName = strName
        End Sub

        Public Property Value As Object
            Get
                Return m_objValue
            End Get
            Set(ByVal objValue As Object)
                m_objValue = objValue
                Console.WriteLine("Excel: cell '{0}\{1}!{2}' set to '{3}'", m_objSheet.Parent.Name, m_objSheet.Name, m_strName, objValue)
            End Set
        End Property
    End Class

    Public Class Windows
        Private ReadOnly m_objWindow As Window

        Friend Sub New(ByVal objWorkbook As Workbook)
            m_objWindow = New Window(objWorkbook)
        End Sub

        ''' <summary>The stand-in holds each workbook's first window alone.</summary>
        Public Function Item(ByVal Index As Integer) As Window
            If Index <> 1 Then Throw New COMException("Subscript out of range: " & Index)
            Return m_objWindow
        End Function
    End Class

    Public Class Window
        Private ReadOnly m_objWorkbook As Workbook
        Private m_bolVisible As Boolean = True

        Friend Sub New(ByVal objWorkbook As Workbook)
            m_objWorkbook = objWorkbook
        End Sub

        Public Property Visible As Boolean
            Get
                Return m_bolVisible
            End Get
            Set(ByVal bolVisible As Boolean)
                m_bolVisible = bolVisible
                Console.WriteLine("Excel: window of '{0}' {1}", m_objWorkbook.Name, If(bolVisible, "shown", "hidden"))
            End Set
        End Property
    End Class
End Namespace
