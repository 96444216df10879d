''' <summary>
''' Keeps an undo/redo history of items of type T in two bounded stacks. AddItem pushes onto the
''' undo stack and empties the redo stack. Undo moves the top item from undo to redo, and Redo moves
''' it back, each raising an event with that item. CanUndo and CanRedo tell whether a move has an
''' item to act on. Each UserStack holds at most 100 items and drops the oldest when full.
''' </summary>
Public Class UndoRedoClass(Of T)
    Private UndoStack As New UserStack(Of T)
    Private RedoStack As New UserStack(Of T)

    Public Event UndoHappened(ByVal item As T)
    Public Event RedoHappened(ByVal item As T)

    Public Sub Clear()
        UndoStack.Clear()
        RedoStack.Clear()
    End Sub
    Public Sub AddItem(ByVal item As T)
        UndoStack.Push(item)
        ' A new edit starts a new history, so what was undone before can no longer be redone.
        RedoStack.Clear()
    End Sub
    Public Sub Undo()
        Dim ITemUndoPopped As T = UndoStack.Pop
        RedoStack.Push(ITemUndoPopped)
        RaiseEvent UndoHappened(ITemUndoPopped)
    End Sub
    Public Sub Redo()
        Dim ITemRedoPopped As T = RedoStack.Pop
        UndoStack.Push(ITemRedoPopped)
        RaiseEvent RedoHappened(ITemRedoPopped)
    End Sub
    Public Function CanUndo() As Boolean
        Return UndoStack.Count > 0
    End Function
    Public Function CanRedo() As Boolean
        Return RedoStack.Count > 0
    End Function

End Class
Public Class UndoRedoItemDefine
    Property EditType As EdittypeDefine
    Property Position As Integer
    Property UndoPathList As List(Of String)
    Property RedoPathList As List(Of String)


    Enum EdittypeDefine
        None
        Add
        Remove
        RemoveAll
        Move
        MoveUp
        MoveDown
        FileLoad
    End Enum

    ''' <summary>
    ''' Undo paths are built from each FileInfo's FullName into a new list, while the redo list is
    ''' stored as the same reference the caller passed.
    ''' </summary>
    Public Sub New(ByVal editType As EdittypeDefine, ByVal fileInfoList As List(Of IO.FileInfo), ByVal redoList As List(Of String))
        Me.EditType = editType
        Me.UndoPathList = New List(Of String)
        For i As Integer = 0 To fileInfoList.Count - 1
            Me.UndoPathList.Add(fileInfoList(i).FullName)
        Next i
        Me.RedoPathList = redoList
    End Sub
    ''' <summary>
    ''' Both lists are stored as given, so later changes the caller makes to them show up here.
    ''' </summary>
    Public Sub New(ByVal editType As EdittypeDefine, ByVal undoLIst As List(Of String), ByVal redoList As List(Of String))
        Me.EditType = editType
        Me.UndoPathList = undoLIst
        Me.RedoPathList = redoList
    End Sub

End Class
Public Class UserStack(Of T)
    Const MaxStackDepth As Integer = 100
    Dim stackList As New List(Of T) ' 스택에 Push로 값을 추가하면, 해당 리스트에 계속 추가 된다.
    Public Sub Push(ByVal item As T)
        ' Push removes index 0, the oldest entry, before it adds when the stack is full. With 100
        ' items, a 101st push drops the first item pushed.
        If stackList.Count = MaxStackDepth Then
            stackList.RemoveAt(0)
        End If
        stackList.Add(item)
    End Sub
    Public Function Pop() As T
        ' An empty stack returns Nothing rather than throwing, which for a value type T is its
        ' default (0 for Integer).
        If stackList.Count = 0 Then Return Nothing
        Dim item As T = stackList(stackList.Count - 1)
        stackList.RemoveAt(stackList.Count - 1)
        Return item
    End Function
    Public Sub Clear()
        stackList.Clear()
    End Sub
    Public ReadOnly Property Count As Integer
        Get
            Return stackList.Count
        End Get
    End Property
End Class
