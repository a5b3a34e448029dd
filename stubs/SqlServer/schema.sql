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
    Decimali INTEGER, DecimaliPrzUn INTEGER, Cambio REAL, MagPFlag INTEGER, MagAFlag INTEGER,
    Cd_PG TEXT COLLATE SQLSERVER, Colli INTEGER, PesoLordo REAL, PesoNetto REAL, VolumeTotale REAL,
    NotePiede TEXT, AbbuonoV REAL, RigheMerce INTEGER, RigheSpesa INTEGER, RigheMerceEvadibili INTEGER,
    RigheSpesaEvadibili INTEGER, AccontoPerc REAL, AccontoFissoV REAL, AccontoV REAL,
    CGCorrispondenzaIvaMerce INTEGER, FTE_Status TEXT, Reserved_1 TEXT,
    NumeroDocRif TEXT COLLATE SQLSERVER, IvaSplit INTEGER
);
CREATE TABLE DORig (
    Id_DORig INTEGER PRIMARY KEY AUTOINCREMENT,
    Id_DOTes INTEGER, Contabile INTEGER, NumeroDoc TEXT COLLATE SQLSERVER, DataDoc TEXT,
    Cd_MGEsercizio TEXT COLLATE SQLSERVER, Cd_DO TEXT COLLATE SQLSERVER, TipoDocumento TEXT COLLATE SQLSERVER,
    Cd_CF TEXT COLLATE SQLSERVER, Cd_VL TEXT COLLATE SQLSERVER, Cambio REAL, Decimali INTEGER,
    DecimaliPrzUn INTEGER, Riga INTEGER, TipoPC TEXT, Cd_Ar TEXT COLLATE SQLSERVER, Descrizione TEXT,
    Cd_ARMisura TEXT COLLATE SQLSERVER, Cd_CGConto TEXT COLLATE SQLSERVER, Cd_Aliquota TEXT COLLATE SQLSERVER,
    Cd_Aliquota_R TEXT COLLATE SQLSERVER, Qta REAL, FattoreToUM1 REAL, QtaEvadibile REAL, QtaEvasa REAL,
    PrezzoUnitarioV REAL, PrezzoAddizionaleV REAL, PrezzoTotaleV REAL, PrezzoTotaleMovFree REAL,
    PrezzoTotaleMovE REAL, Omaggio INTEGER, DataConsegna TEXT, Evasa INTEGER, Evadibile INTEGER,
    Esecutivo INTEGER, Reserved_1 TEXT, CAPartenza INTEGER, CADurata INTEGER, FattoreScontoRiga REAL,
    FattoreScontoAddizionale REAL, FattoreScontoTotale REAL, FattoreProvv_1 REAL, FattoreProvv_2 REAL,
    ImportiIvati INTEGER, DoIntentoFix INTEGER, Cd_CACda TEXT, Cd_CAVda TEXT, Cd_MG_P TEXT COLLATE SQLSERVER
);
CREATE TABLE DOTotali (
    Id_DOTotali INTEGER PRIMARY KEY AUTOINCREMENT,
    Id_DoTes INTEGER, Cambio REAL, AbbuonoV REAL, AccontoV REAL, AccontoE REAL,
    TotImponibileV REAL, TotImponibileE REAL, TotImpostaV REAL, TotImpostaE REAL,
    TotDocumentoV REAL, TotDocumentoE REAL, TotMerceLordoV REAL, TotMerceNettoV REAL,
    TotEsenteV REAL, TotEsenteE REAL, TotSpese_TV REAL, TotSpese_NV REAL, TotSpese_MV REAL,
    TotSpese_BV REAL, TotSpese_AV REAL, TotSpese_VV REAL, TotSpese_ZV REAL, TotSpese_RV REAL,
    TotScontoV REAL, TotScontoE REAL, TotOmaggio_MV REAL, TotOmaggio_ME REAL, TotOmaggio_IV REAL,
    TotOmaggio_IE REAL, TotaPagareV REAL, TotaPagareE REAL, TotProvvigione_1V REAL,
    TotProvvigione_2V REAL, RA_ImportoV REAL, RA_ImportoE REAL, TotImpostaRCV REAL, TotImpostaRCE REAL
);
CREATE TABLE DOIva (
    Id_DOIva INTEGER PRIMARY KEY AUTOINCREMENT,
    Id_DOTes INTEGER, Cd_Aliquota TEXT COLLATE SQLSERVER, Aliquota REAL, Cambio REAL,
    ImponibileV REAL, ImpostaV REAL, Omaggio INTEGER, Cd_CGConto TEXT COLLATE SQLSERVER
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
    Cd_Aliquota TEXT COLLATE SQLSERVER, Aliquota REAL
);
