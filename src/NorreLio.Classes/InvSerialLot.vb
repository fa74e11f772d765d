''' <summary>
''' Plain data holder for one serial or lot inventory line, with location, quantity, unit, expiry,
''' bin and dimension. Each "Old" property stands beside its current counterpart so both values can
''' be carried together. The class has no logic, so nothing keeps the two sets in step or checks
''' them.
''' </summary>
Public Class InvSerialLot

 Public Property SerialNumber As String

 Public Property Location As String

 Public Property Quantity As Decimal

 Public Property Unit As String

 Public Property ExpiryDateExists As Boolean

 Public Property ExpiryDate As Date

 Public Property LastDoc As String

 Public Property LastStatus As Integer

 Public Property SerialLotType As Integer

 Public Property LineNumber As Integer

 Public Property DimensionExists As Boolean

 Public Property Dimension As String

 Public Property OldSerialNumber As String

 Public Property OldSerialNumberGRV As String

 Public Property OldLocation As String

 Public Property OldQuantity As Decimal

 Public Property OldExpiryDate As Date

 Public Property OldLastDoc As String

 Public Property OldLastStatus As Integer

 Public Property OldSerialLotType As Integer

 Public Property OldLineNumber As Integer

 Public Property InvSerialType As String

 Public Property BinID As Integer

 Public Property Bin As String

End Class
