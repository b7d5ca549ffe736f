' Declares the instance fields that every part of the partial class OM_CSHInstLdgr_can shares:
' data-access, XML message, string, sequence, configuration, approval, denomination, validation
' and charge helpers, each built with New when an instance is constructed, plus a culture and
' scratch result arrays.
Imports TL = WELNONOFRW
Imports WELNONO.WELNONOGEN
Imports System 
Imports TTDataAccess.FRW.TTDataAccess
Imports TL.FRW.TTUnAuthorized
Imports System.Data.SqlClient
Imports System.Data
Imports WELNONO.CASHIERS.DAL
Imports System.Globalization
Imports WELNONO.FAS
Namespace OM

Partial Public Class OM_CSHInstLdgr_can

#Region "Variable Declaration"

    Dim objDalTxn As New DAL_CSHInstLdgr
    Dim objXMLMsg As New TL.FRW.TTXMLMessage.clsXMLMessage
    Dim objTdll As New TL.FRW.TTDeveloper.StrManip

    Dim objBnkSysGen As New WELNONOGEN.clsWELNONOGEN
    Dim objBnkSys As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objDraft As New TL.FRW.TTDraft.DAL_Draft
    Dim objVchEntry As New clsDAL_VoucherEntry

    Dim objBsnscmp As New clsBusnsOprtnComp
    Dim objseq As New TL.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objTxn As New DAComCon

    Dim objBConfg As New TL.FRW.CBS_Config.CBS_Config
    Dim objApprval As New TL.FRW.TTUnAuthorized.TTUnAuthorized
    Dim InstLdgr As New clsInstLdgrPosting
    Dim ObjApprptn As New DALAppropriation.clsDALAppropriation
    Dim objDenom As New TL.FRW.TTDenomination.clsDenomination
    Dim objBLCom As New clsBLBusnValidation
    Dim objDALCom As New clsDALBusnValidation
    Dim objBrVald As New BRValidation.ClsBRValidation

    Dim ObjChrgCal As New clsDmdChrgCalc


    ''' <summary>
    ''' The second argument True lets the machine's user overrides of the hi-IN settings apply to
    ''' this culture.
    ''' </summary>
    Dim cul As New CultureInfo("hi-IN", True)

    ''' <summary>
    ''' Each array is declared with upper bound 2, so it holds three elements indexed 0 to 2.
    ''' </summary>
    Dim StrRtn(2) As String
    Dim StrLclRet(2) As String
    Dim DsOprDet As New DataSet
    Dim strPenAmt(2) As String

#End Region

End Class
End Namespace
