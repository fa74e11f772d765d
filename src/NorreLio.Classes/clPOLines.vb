' Tracks the quantities for one line. It splits QtyRemaining against QtyONINVOICESTOCK, and
' QtyOriginalBuyRemain against QtyONINVOICEBUY.
Option Explicit On

Public Class clPOLines
    Public PartNumber As String
    Public Location As String
    Public LineNo As Integer
    Public QtyOriginal As Decimal
    Public QtyRemaining As Decimal
    Public QtyOriginalBuy As Decimal
    Public QtyOriginalBuyRemain As Decimal
    Public QtyONINVOICEBUY As Decimal = 0
    Public QtyONINVOICESTOCK As Decimal = 0

    Public Function LineIsCompleted() As Boolean
        If QtyRemaining <= QtyONINVOICESTOCK Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the smaller of QtyRemaining and QtyONINVOICESTOCK. With 10 remaining, 4 on invoice
    ''' gives 4 and 12 on invoice gives 10. Added to ReturnQtyRemainingStock, the result equals
    ''' QtyRemaining.
    ''' </summary>
    Public Function ReturnQtyToRemoveStock() As Decimal
        If QtyRemaining = 0 Then
            Return 0
        End If

        If QtyRemaining <= QtyONINVOICESTOCK Then
            Return QtyRemaining
        Else 'QtyRemaining > QtyONINVOICESTOCK
            Return QtyONINVOICESTOCK
        End If
    End Function

    ''' <summary>
    ''' With 10 remaining and 4 on invoice, this returns 6. The result is never negative.
    ''' </summary>
    Public Function ReturnQtyRemainingStock() As Decimal
        If QtyRemaining = 0 Then
            Return 0
        End If

        If QtyRemaining <= QtyONINVOICESTOCK Then
            Return 0
        Else 'QtyRemaining > QtyONINVOICESTOCK
            Return QtyRemaining - QtyONINVOICESTOCK
        End If
    End Function

    ''' <summary>
    ''' Follows the same pattern for buy quantities: 8 remaining with 3 on invoice gives 5, and the
    ''' result never goes below 0.
    ''' </summary>
    Public Function ReturnQtyRemainingBuy() As Decimal
        If QtyOriginalBuyRemain = 0 Then
            Return 0
        End If

        If QtyOriginalBuyRemain <= QtyONINVOICEBUY Then
            Return 0
        Else
            Return QtyOriginalBuyRemain - QtyONINVOICEBUY
        End If
    End Function
End Class
