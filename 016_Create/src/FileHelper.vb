Imports System.IO

Public Class FileHelper
  ''' <summary>
  ''' This walks the tree with an explicit stack instead of recursion, so deep trees cannot overflow
  ''' the call stack. Results come in pop order, not sorted.
  ''' </summary>
  Public Shared Function GetFilesRecursive(ByVal initial As String) As List(Of String)
    ' This list stores the results.
    Dim result As New List(Of String)

    ' This stack stores the directories to process.
    Dim stack As New Stack(Of String)

    ' Add the initial directory
    stack.Push(initial)

    ' Continue processing for each stacked directory
    Do While (stack.Count > 0)
      ' Get top directory string
      Dim dir As String = stack.Pop
      ' An error on one folder, such as access denied or a missing path, skips that folder and its
      ' subfolders. An unreadable start folder returns an empty list.
      Try
        ' Add all immediate file paths
        result.AddRange(Directory.GetFiles(dir, "*.fu2"))

        ' Loop through all subdirectories and add them to the stack.
        Dim directoryName As String
        For Each directoryName In Directory.GetDirectories(dir)
          stack.Push(directoryName)
        Next

      Catch ex As Exception
      End Try
    Loop

    ' Return the list
    Return result
  End Function

  ''' <summary>
  ''' This is the same walk as GetFilesRecursive but collects *.plt. A three-character extension
  ''' pattern also matches longer extensions that start with it.
  ''' </summary>
  Public Shared Function GetFilesRecursivePLT(ByVal initial As String) As List(Of String)
    ' This list stores the results.
    Dim result As New List(Of String)

    ' This stack stores the directories to process.
    Dim stack As New Stack(Of String)

    ' Add the initial directory
    stack.Push(initial)

    ' Continue processing for each stacked directory
    Do While (stack.Count > 0)
      ' Get top directory string
      Dim dir As String = stack.Pop
      Try
        ' Add all immediate file paths
        result.AddRange(Directory.GetFiles(dir, "*.plt"))

        ' Loop through all subdirectories and add them to the stack.
        Dim directoryName As String
        For Each directoryName In Directory.GetDirectories(dir)
          stack.Push(directoryName)
        Next

      Catch ex As Exception
      End Try
    Loop

    ' Return the list
    Return result
  End Function
End Class
