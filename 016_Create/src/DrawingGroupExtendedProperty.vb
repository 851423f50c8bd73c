' Registers a Boolean attached property, defaulting to False, that marks any DependencyObject as a
' spacing reference, with static wrappers over SetValue and GetValue.
Imports System.Windows

Public Class DrawingGroupExtendedProperty
  Public Shared ReadOnly IsSpacingReference As DependencyProperty = _
                         DependencyProperty.RegisterAttached("IsSpacingReference", _
                         GetType(Boolean), GetType(DrawingGroupExtendedProperty), _
                         New PropertyMetadata(False))

  Public Shared Sub SetAsSpacingReference(obj As DependencyObject, value As Boolean)
    obj.SetValue(IsSpacingReference, value)
  End Sub

  Public Shared Function GetAsSpacingReference(obj As DependencyObject) As Boolean
    ' Objects never set return the registered default, False.
    Return CBool(obj.GetValue(IsSpacingReference))
  End Function
End Class
