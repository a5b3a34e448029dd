-- The SQL Server stand-in's tables: those and the columns that CreaCodici's main.vb names.
-- Text compares as SQL Server's does, through the stand-in's SQLSERVER collation.
CREATE TABLE DOTes (
    Id_DoTes INTEGER PRIMARY KEY AUTOINCREMENT,
    Cd_Do TEXT COLLATE SQLSERVER, TipoDocumento TEXT COLLATE SQLSERVER, DoBitMask INTEGER,
    Cd_CF TEXT COLLATE SQLSERVER, CliFor TEXT COLLATE SQLSERVER, Cd_CN TEXT COLLATE SQLSERVER,
    Contabile INTEGER, TipoFattura INTEGER, ImportiIvati INTEGER, IvaSospesa INTEGER, Esecutivo INTEGER,
    Prelevabile INTEGER, Modificabile INTEGER, ModificabilePdf INTEGER,
    NumeroDoc TEXT COLLATE SQLSERVER,
    NumeroDocI INTEGER GENERATED ALWAYS AS (CAST(NumeroDoc AS INTEGER)),
    DataDoc TEXT, Cd_MGEsercizio TEXT COLLATE SQLSERVER, EsAnno INTEGER, Cd_VL TEXT COLLATE SQLSERVER,
    Decimali INTEGER, DecimaliPrzUn INTEGER, Cambio FLOAT, MagPFlag INTEGER, MagAFlag INTEGER,
    Cd_PG TEXT COLLATE SQLSERVER, Colli INTEGER, PesoLordo FLOAT, PesoNetto FLOAT, VolumeTotale FLOAT,
    NotePiede TEXT, AbbuonoV FLOAT, RigheMerce INTEGER, RigheSpesa INTEGER, RigheMerceEvadibili INTEGER,
    RigheSpesaEvadibili INTEGER, AccontoPerc FLOAT, AccontoFissoV FLOAT, AccontoV FLOAT,
    CGCorrispondenzaIvaMerce INTEGER, FTE_Status TEXT, Reserved_1 TEXT,
    NumeroDocRif TEXT COLLATE SQLSERVER, IvaSplit INTEGER
);
CREATE TABLE DORig (
    Id_DORig INTEGER PRIMARY KEY AUTOINCREMENT,
    Id_DOTes INTEGER, Contabile INTEGER, NumeroDoc TEXT COLLATE SQLSERVER, DataDoc TEXT,
    Cd_MGEsercizio TEXT COLLATE SQLSERVER, Cd_DO TEXT COLLATE SQLSERVER, TipoDocumento TEXT COLLATE SQLSERVER,
    Cd_CF TEXT COLLATE SQLSERVER, Cd_VL TEXT COLLATE SQLSERVER, Cambio FLOAT, Decimali INTEGER,
    DecimaliPrzUn INTEGER, Riga INTEGER, TipoPC TEXT, Cd_Ar TEXT COLLATE SQLSERVER, Descrizione TEXT,
    Cd_ARMisura TEXT COLLATE SQLSERVER, Cd_CGConto TEXT COLLATE SQLSERVER, Cd_Aliquota TEXT COLLATE SQLSERVER,
    Cd_Aliquota_R TEXT COLLATE SQLSERVER, Qta FLOAT, FattoreToUM1 FLOAT, QtaEvadibile FLOAT, QtaEvasa FLOAT,
    PrezzoUnitarioV FLOAT, PrezzoAddizionaleV FLOAT, PrezzoTotaleV FLOAT, PrezzoTotaleMovFree FLOAT,
    PrezzoTotaleMovE FLOAT, Omaggio INTEGER, DataConsegna TEXT, Evasa INTEGER, Evadibile INTEGER,
    Esecutivo INTEGER, Reserved_1 TEXT, CAPartenza INTEGER, CADurata INTEGER, FattoreScontoRiga FLOAT,
    FattoreScontoAddizionale FLOAT, FattoreScontoTotale FLOAT, FattoreProvv_1 FLOAT, FattoreProvv_2 FLOAT,
    ImportiIvati INTEGER, DoIntentoFix INTEGER, Cd_CACda TEXT, Cd_CAVda TEXT, Cd_MG_P TEXT COLLATE SQLSERVER
);
CREATE TABLE DOTotali (
    Id_DOTotali INTEGER PRIMARY KEY AUTOINCREMENT,
    Id_DoTes INTEGER, Cambio FLOAT, AbbuonoV FLOAT, AccontoV FLOAT, AccontoE FLOAT,
    TotImponibileV FLOAT, TotImponibileE FLOAT, TotImpostaV FLOAT, TotImpostaE FLOAT,
    TotDocumentoV FLOAT, TotDocumentoE FLOAT, TotMerceLordoV FLOAT, TotMerceNettoV FLOAT,
    TotEsenteV FLOAT, TotEsenteE FLOAT, TotSpese_TV FLOAT, TotSpese_NV FLOAT, TotSpese_MV FLOAT,
    TotSpese_BV FLOAT, TotSpese_AV FLOAT, TotSpese_VV FLOAT, TotSpese_ZV FLOAT, TotSpese_RV FLOAT,
    TotScontoV FLOAT, TotScontoE FLOAT, TotOmaggio_MV FLOAT, TotOmaggio_ME FLOAT, TotOmaggio_IV FLOAT,
    TotOmaggio_IE FLOAT, TotaPagareV FLOAT, TotaPagareE FLOAT, TotProvvigione_1V FLOAT,
    TotProvvigione_2V FLOAT, RA_ImportoV FLOAT, RA_ImportoE FLOAT, TotImpostaRCV FLOAT, TotImpostaRCE FLOAT
);
CREATE TABLE DOIva (
    Id_DOIva INTEGER PRIMARY KEY AUTOINCREMENT,
    Id_DOTes INTEGER, Cd_Aliquota TEXT COLLATE SQLSERVER, Aliquota FLOAT, Cambio FLOAT,
    ImponibileV FLOAT, ImpostaV FLOAT, Omaggio INTEGER, Cd_CGConto TEXT COLLATE SQLSERVER
);
CREATE TABLE DO (
    Cd_Do TEXT COLLATE SQLSERVER, TipoDocumento TEXT COLLATE SQLSERVER,
    Cd_CN TEXT COLLATE SQLSERVER, Cd_CGCausale TEXT COLLATE SQLSERVER
);
CREATE TABLE CGCausale (
    Cd_CGCausale TEXT COLLATE SQLSERVER, Cd_CGRegistro TEXT COLLATE SQLSERVER,
    Tipo TEXT COLLATE SQLSERVER, Cd_CGLiq TEXT COLLATE SQLSERVER
);
CREATE TABLE AR (
    Cd_AR TEXT COLLATE SQLSERVER, Descrizione TEXT, Cd_ARMisura TEXT COLLATE SQLSERVER,
    Cd_Aliquota_V TEXT COLLATE SQLSERVER, xCd_Web TEXT COLLATE SQLSERVER
);
CREATE TABLE Aliquota (
    Cd_Aliquota TEXT COLLATE SQLSERVER, Aliquota FLOAT
);
