''' <summary>
''' List raising ItemAdded after each Add called through a MyList reference.
''' </summary>
Public Class MyList(Of T)
  Inherits List(Of T)
  Public Event ItemAdded()

  Overloads Sub Add(ByVal obj As T)
    MyBase.Add(obj)
    RaiseEvent ItemAdded()
  End Sub
End Class
