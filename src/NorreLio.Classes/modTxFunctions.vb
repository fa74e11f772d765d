Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' Tax enumerations and helpers shared by the tax classes and the documents that store tax.
''' </summary>
Public Module modTxFunctions

    ''' <summary>
    ''' Which side of tax a list of codes is loaded for, and the type stored in tblTax.intType and
    ''' tblTaxDT.intType. Input (tax paid on purchases) posts to tblTaxDef.intPurchAcct, AR (tax
    ''' charged on sales) to tblTaxDef.intSalesAcct. INPUTTYPE, OUTPUTTYPE and eAR are the same
    ''' sides under the names some callers use.
    ''' </summary>
    Public Enum PL_TaxType
        Input = 0
        AR = 1
        PL_TRANSACTION = 2
        INPUTTYPE = Input
        OUTPUTTYPE = AR
        eAR = AR
    End Enum

    ''' <summary>
    ''' The module that wrote a tblTax row (tblTax.intModule), numbered as PL_JournalEntryModules.
    ''' </summary>
    Public Enum PL_TaxModule
        PL_AP = 1
        AR = 2
    End Enum

    ''' <summary>
    ''' The tax line as bytes for the image column of a document line (imgTaxObj). The codes and
    ''' exemptions it was built from are not part of it, only its tax code, amount and taxes.
    ''' </summary>
    Public Function TaxObjectSerialize(ByVal TaxLine As clTaxLine) As Byte()
        Using ms As New MemoryStream
            Dim bf As New BinaryFormatter
            bf.Serialize(ms, TaxLine)
            Return ms.ToArray
        End Using
    End Function

End Module
