''' <summary>
''' Values shared by the form's steps: the connection, the report being built and its totals, and
''' the parameters that Leer_Prm reads from PdvPrm.
''' </summary>
Module modGlobales

    Public modSvrSql As String
    Public modPswSql As String
    Public modstrBDPdv As String
    Public modstrcnnBDPdv As String

    Public modRep As Integer
    Public mtipRep As Integer
    Public modDataView As DataView
    Public modDataViewCan As DataView
    Public modDataViewPag As DataView

    Public mNomEmp, mNomEmpL, mImpSvr As String
    Public mEmp, mPos, mLoc, mCaj As String
    Public mServerPos As String

    Public mdec91, mdec92, mdec93, mdec94, mdec95, mdec96, mdec97, mdec98, mdec99 As Decimal
    Public mdecPro, mdecPagos, mdecEfeCob, mdecCam, mdecVtaTot, mdecTotAbi As Decimal
    Public mCtas, mPers, mHom, mMuj As Integer
    Public mPromCta, mPromPer, mPorCor, mPorHom, mPorMuj As Decimal

    ' PdvPrm row '0001', read by position in Leer_Prm.
    Public mdecTc, mdecCobExc, mdecCmsGrl As Decimal
    Public mVecPdv, mVecSup, mStaFecVta, mForNot, mPac As String
    Public mExhRep, mintBtn, mintMin1, mintMin2, mPunReq As Integer
    Public mSvrSmtp, mCveSmtp, mSegSmtp, mPtoSmtp As String
    Public mDeEmi, mPswEmi, mAsuEmi, mMsgEmi, mCopia, mUsuario, mPswUsuario As String
    Public mSuc, mSvrCer, mSvrRec, mCodSeg, mMetCanjPun, mMetAcumPun, mSvrRfc As String

End Module
