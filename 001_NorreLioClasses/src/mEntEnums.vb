''' <summary>
''' Enumerations of the enterprise features.
''' </summary>
Public Module mEntEnums

    ''' <summary>
    ''' The statement day of a term: Day1 to Day28 are the combo index (day - 1), LastDay the month's end.
    ''' </summary>
    Public Enum PL_TermsStatementDateIs
        Day1 = 0
        Day2
        Day3
        Day4
        Day5
        Day6
        Day7
        Day8
        Day9
        Day10
        Day11
        Day12
        Day13
        Day14
        Day15
        Day16
        Day17
        Day18
        Day19
        Day20
        Day21
        Day22
        Day23
        Day24
        Day25
        Day26
        Day27
        Day28
        LastDay
    End Enum

End Module
