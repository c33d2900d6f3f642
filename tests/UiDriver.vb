Imports System.Reflection
Imports System.Windows.Forms

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the program's forms in a test: pumps messages, reaches private members, and watches for
''' any other window that opens (an error message box, a dialog). OnDialog may handle such a window
''' and return True; any window it leaves is recorded in Unexpected and closed.
''' </summary>
Public NotInheritable Class UiDriver
    Implements IDisposable

    ''' <summary>
    ''' Runs a 100 ms WinForms timer that scans Application.OpenForms for visible forms that are not
    ''' yet known. Each new form is marked known and offered to OnDialog; if OnDialog does not
    ''' handle it, its type name and caption are added to Unexpected and the form is closed. Forms
    ''' passed to the constructor or to Expect are never inspected. The timer ticks only while
    ''' messages are pumped, so Pump or Until must run for dialogs to be caught. Shared helpers read
    ''' and call members by reflection, click the save button and collect visible label texts.
    ''' </summary>
    Private ReadOnly _timer As New Timer With {.Interval = 100}
    Private ReadOnly _known As New HashSet(Of Form)
    Public ReadOnly Unexpected As New List(Of String)
    Public Property OnDialog As Func(Of Form, Boolean)

    Public Sub New(ParamArray known As Form())
        Expect(known)
        AddHandler _timer.Tick, AddressOf Watch
        _timer.Start()
    End Sub

    Public Sub Expect(ParamArray known As Form())
        For Each item In known
            _known.Add(item)
        Next
    End Sub

    Private Sub Watch(sender As Object, e As EventArgs)
        ' ToList takes a snapshot, because closing a form inside the loop changes OpenForms while
        ' it is being walked.
        For Each item In Application.OpenForms.Cast(Of Form)().ToList()
            ' Hidden forms are skipped without being marked known, so they are checked again once
            ' they are shown.
            If _known.Contains(item) OrElse Not item.Visible Then Continue For
            ' The form is marked known before OnDialog runs, so it is offered to the handler at
            ' most once.
            _known.Add(item)
            If OnDialog IsNot Nothing AndAlso OnDialog(item) Then Continue For
            Unexpected.Add(item.GetType().Name & ": " & item.Text)
            item.Close()
        Next
    End Sub

    Public Shared Sub Pump(milliseconds As Integer)
        Dim stopAt = Date.UtcNow.AddMilliseconds(milliseconds)
        While Date.UtcNow < stopAt
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub

    Public Shared Function Until(condition As Func(Of Boolean), Optional milliseconds As Integer = 15000) As Boolean
        Dim stopAt = Date.UtcNow.AddMilliseconds(milliseconds)
        ' The condition is checked once more after the loop, so a condition met at the deadline
        ' still returns True; with milliseconds 0 the loop usually does not run and the result is
        ' a single condition() call.
        While Not condition() AndAlso Date.UtcNow < stopAt
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
        Return condition()
    End Function

    Public Shared Function Member(Of T)(owner As Object, name As String) As T
        Dim type = owner.GetType()
        ' The loop walks up the base types because GetField with NonPublic does not return private
        ' fields declared on a base class.
        While type IsNot Nothing
            Dim field = type.GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
            If field IsNot Nothing Then Return CType(field.GetValue(owner), T)
            type = type.BaseType
        End While
        Throw New MissingFieldException(owner.GetType().Name, name)
    End Function

    Public Shared Function Invoke(owner As Object, name As String, ParamArray args As Object()) As Object
        ' Unlike Member, only the runtime type's own lookup is used here, and an overloaded name
        ' makes GetMethod throw.
        Return owner.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(owner, args)
    End Function

    ''' <summary>
    ''' Clicks an EditFormBase's save button.
    ''' </summary>
    Public Shared Sub Save(form As Form)
        Member(Of Button)(form, "_saveButton").PerformClick()
    End Sub

    Public Shared Function Labels(root As Control) As IEnumerable(Of String)
        ' A visible Label gives its text and is not descended into, while any other control is
        ' searched recursively; Visible reads False for a label whose parent is hidden, so those
        ' labels are left out.
        Return root.Controls.Cast(Of Control)().SelectMany(Function(child) If(TypeOf child Is Label AndAlso child.Visible, {child.Text}, Labels(child)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Dispose()
    End Sub
End Class
