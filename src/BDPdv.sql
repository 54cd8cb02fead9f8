-- BDPdv: the tables and views that RepPdv reads. T-SQL; batches end at GO lines.
-- PdvPrm is read by position (see Leer_Prm), so the order of its columns matters.
CREATE TABLE PdvPrm (
    PdvPrm_Cve VARCHAR(4) NOT NULL PRIMARY KEY,
    PdvPrm_Tc DECIMAL(12, 4),
    PdvPrm_VecPdv VARCHAR(250),
    PdvPrm_SvrSmtp VARCHAR(100),
    PdvPrm_CveSmtp VARCHAR(100),
    PdvPrm_SegSmtp VARCHAR(10),
    PdvPrm_PtoSmtp VARCHAR(10),
    PdvPrm_DeEmi VARCHAR(100),
    PdvPrm_PswEmi VARCHAR(100),
    PdvPrm_AsuEmi VARCHAR(100),
    PdvPrm_MsgEmi VARCHAR(250),
    PdvPrm_Copia VARCHAR(100),
    PdvPrm_Pac INT,
    PdvPrm_Usuario VARCHAR(50),
    PdvPrm_PswUsuario VARCHAR(50),
    PdvPrm_TabPagGrl VARCHAR(50),
    PdvPrm_ForNot VARCHAR(3),
    PdvPrm_Btn INT,
    PdvPrm_VecSup VARCHAR(8),
    PdvPrm_Col19 VARCHAR(50),
    PdvPrm_CobExc DECIMAL(12, 2),
    PdvPrm_Col21 VARCHAR(50),
    PdvPrm_Col22 VARCHAR(50),
    PdvPrm_Col23 VARCHAR(50),
    PdvPrm_VersionSvr VARCHAR(20),
    PdvPrm_ImpSvr VARCHAR(100),
    PdvPrm_StaFecVta VARCHAR(1),
    PdvPrm_Min1 INT,
    PdvPrm_Min2 INT,
    PdvPrm_CmsGrl DECIMAL(12, 2),
    PdvPrm_Col30 VARCHAR(50),
    PdvPrm_Col31 VARCHAR(50),
    PdvPrm_Col32 VARCHAR(50),
    PdvPrm_Col33 VARCHAR(50),
    PdvPrm_Suc VARCHAR(3),
    PdvPrm_SvrCer VARCHAR(100),
    PdvPrm_SvrRec VARCHAR(100),
    PdvPrm_CodSeg VARCHAR(50),
    PdvPrm_PunReq INT,
    PdvPrm_MetCanjPun VARCHAR(1),
    PdvPrm_MetAcumPun VARCHAR(1),
    PdvPrm_LicSie VARCHAR(100),
    PdvPrm_SvrRfc VARCHAR(100),
    PdvPrm_NomEmp VARCHAR(100)
)
GO
-- Items, groups (one character) and payment codes; the description is column 1.
CREATE TABLE PdvPlu (
    PdvPlu_Cve VARCHAR(10) NOT NULL PRIMARY KEY,
    PdvPlu_Des VARCHAR(50)
)
GO
-- Accounts of the day. StaAbi '1' is closed, '0' open.
CREATE TABLE PdvCta (
    PdvCta_Con INT NOT NULL PRIMARY KEY,
    PdvCta_Cta VARCHAR(10),
    PdvCta_Caj VARCHAR(3),
    PdvCta_StaAbi VARCHAR(1),
    PdvCta_StaEsEfe VARCHAR(1),
    PdvCta_Per INT,
    PdvCta_Hom INT,
    PdvCta_Muj INT,
    PdvCta_Cam DECIMAL(12, 2),
    PdvCta_EfeNet DECIMAL(12, 2),
    PdvCta_92 DECIMAL(12, 2),
    PdvCta_93 DECIMAL(12, 2),
    PdvCta_94 DECIMAL(12, 2),
    PdvCta_95 DECIMAL(12, 2),
    PdvCta_96 DECIMAL(12, 2),
    PdvCta_97 DECIMAL(12, 2),
    PdvCta_98 DECIMAL(12, 2),
    PdvCta_99 DECIMAL(12, 2),
    PdvCta_Pro DECIMAL(12, 2)
)
GO
-- Lines of the accounts. Vod 'V' is voided, Fwd 'f' forwarded, Mod '1' a modifier.
CREATE TABLE PdvCdx (
    PdvCdx_Cve INT NOT NULL PRIMARY KEY,
    PdvCdx_Ptr INT NOT NULL,
    PdvCdx_Plu VARCHAR(10) NOT NULL,
    PdvCdx_Can DECIMAL(12, 2),
    PdvCdx_Sub DECIMAL(12, 2),
    PdvCdx_Vod VARCHAR(1) NOT NULL DEFAULT '',
    PdvCdx_Fwd VARCHAR(1) NOT NULL DEFAULT '',
    PdvCdx_Mod VARCHAR(1) NOT NULL DEFAULT '0'
)
GO
-- Payments; Ptr is the account's Con.
CREATE TABLE PdvPag (
    PdvPag_Cve INT NOT NULL PRIMARY KEY,
    PdvPag_Ptr INT NOT NULL,
    PdvPag_Plu VARCHAR(10) NOT NULL,
    PdvPag_Imp DECIMAL(12, 2),
    PdvPag_Tca DECIMAL(12, 4),
    PdvPag_Abr VARCHAR(10),
    PdvPag_Ord VARCHAR(3),
    PdvPag_Hor VARCHAR(8)
)
GO
-- Cancellation reasons.
CREATE TABLE PdvMca (
    PdvMca_Cve VARCHAR(3) NOT NULL PRIMARY KEY
)
GO
CREATE VIEW vwCta AS
SELECT PdvCta_Cta AS aCta, PdvCta_Con AS aCon, PdvCta_Caj AS aCaj, PdvCta_StaAbi AS aStaAbi,
       PdvCta_StaEsEfe AS aStaEsEfe, PdvCta_Per AS aPer, PdvCta_Hom AS aHom, PdvCta_Muj AS aMuj,
       PdvCta_Cam AS aCam, PdvCta_EfeNet AS aEfeNet, PdvCta_92 AS a92, PdvCta_93 AS a93,
       PdvCta_94 AS a94, PdvCta_95 AS a95, PdvCta_96 AS a96, PdvCta_97 AS a97, PdvCta_98 AS a98,
       PdvCta_99 AS a99, PdvCta_Pro AS aPro
FROM PdvCta
GO
CREATE VIEW vwCdx AS
SELECT PdvCdx_Cve AS aCve, PdvCta_Cta AS aCta, PdvCdx_Plu AS aPlu, PdvPlu_Des AS aDes,
       PdvCdx_Can AS aCan, PdvCdx_Sub AS aSub, PdvCdx_Vod AS aVod, PdvCdx_Mod AS aMod,
       PdvCta_StaAbi AS aStaAbi
FROM PdvCdx INNER JOIN PdvCta ON PdvCdx_Ptr = PdvCta_Con
     LEFT OUTER JOIN PdvPlu ON PdvCdx_Plu = PdvPlu_Cve
GO
CREATE VIEW vwPag AS
SELECT PdvPag_Plu AS aPlu, PdvPlu_Des AS aNomL, PdvPag_Imp AS aImp, PdvPag_Tca AS aTca,
       PdvPag_Abr AS aAbr, PdvPag_Ptr AS aPtr, PdvPag_Ord AS aOrd, PdvPag_Hor AS aHor
FROM PdvPag LEFT OUTER JOIN PdvPlu ON PdvPag_Plu = PdvPlu_Cve
GO
CREATE VIEW vwMca AS
SELECT PdvMca_Cve AS aCve
FROM PdvMca
GO
