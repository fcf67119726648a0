-- GBO schema (PostgreSQL): one table per business class, columns named as its fields.
CREATE DOMAIN txt AS text NOT NULL DEFAULT '';

CREATE TABLE ADRESSE (
  ADadnr bigint PRIMARY KEY, ADadtype txt, ADanrede txt, ADtitel txt, ADtitelB txt, ADznf1 txt, ADvnf2 txt, ADsube txt,
  ADstrasse txt, ADstrobjekt txt, ADland txt, ADplz txt, ADort txt, ADzuskennz txt, ADnomail integer DEFAULT 0,
  ADledname txt, ADberuf txt, ADtelp txt, ADfaxp txt, ADtelf txt, ADfaxf txt, ADsipnr txt, ADmobil1 txt, ADmobil2 txt,
  ADgebdatum date, ADfamstand txt, ADstaatsb txt, ADemail txt, ADinternet txt, ADfadnr bigint DEFAULT 0, ADbemerkung txt,
  ADfoto txt, ADbankblz txt, ADbank txt, ADbankbic txt, ADbankkonto txt, ADbankiban txt, ADfinummer txt, ADuid txt,
  ADquelle txt, ADfunktion txt, ADsprache txt, ADloek txt, ADeruser txt, ADerda timestamp DEFAULT localtimestamp,
  ADaeuser txt, ADaeda timestamp DEFAULT localtimestamp);
CREATE INDEX adresse_ademail ON ADRESSE (lower(ADemail));

CREATE TABLE AD_CI (ACIadnr bigint, ACIart txt, ACIkontakt txt, PRIMARY KEY (ACIadnr, ACIart));

CREATE TABLE GRUPPE_MBR (GRMhgruppe txt, GRMprojektnr bigint, GRMgruppe txt, GRMadnr bigint, GRMzusendekez txt,
  PRIMARY KEY (GRMhgruppe, GRMprojektnr, GRMgruppe, GRMadnr));

-- Codes; parameters are rows of code "*PAR" (index = parameter name) with values CTPx1..CTPx3, CTPz1.
CREATE TABLE CODE_POS (CTPcodename txt, CTPindex txt, CTPtext txt, CTPmemo1 txt, CTPmemo2 txt, CTPtxt1 txt,
  CTPx1 txt, CTPx2 txt, CTPx3 txt, CTPz1 bigint DEFAULT 0, CTPloek txt, PRIMARY KEY (CTPcodename, CTPindex));

CREATE TABLE BENUTZER (USRbenutzer txt PRIMARY KEY, USRemail txt, USRbereichStd txt, USRloek txt);

CREATE TABLE KAMP (KPkid bigint PRIMARY KEY, KPbezeichnung txt, KPinout txt, KPdatvon date, KPdatbis date, KPmail txt,
  KPprojektnr bigint DEFAULT 0, KPappid txt, KPclient txt, KPtenant txt);

CREATE TABLE KAMPR (KPRid bigint PRIMARY KEY, KPRkid bigint, KPRtyp txt, KPRart txt, KPRtext txt, KPRdatum timestamp,
  KPRmailbody txt, KPRprojektnr bigint DEFAULT 0, KPReinheitennr txt, KPRbereich txt, KPRherkunft txt, KPRuser txt, KPRxml txt,
  KPRadnr bigint DEFAULT 0, KPRmailtel txt, KPRname txt, KPRbemerkungen txt, KPRgfnummer bigint DEFAULT 0, KPRstatus txt,
  KPRaeda timestamp, KPRaeuser txt);

-- A business case with its first entry (GFA...), whose document is the SYSTORE row GFAstoreid.
CREATE TABLE GFALL (GFgfnummer bigint PRIMARY KEY, GFbezeichnung txt, GFprojektnr bigint DEFAULT 0, GFeinheitennr txt,
  GFmangelId bigint DEFAULT 0, GFlink txt, GFbemerkung txt, GFdatum timestamp, GFgfvorlagenr integer DEFAULT 0, GFvbez txt,
  GFsortierung txt, GFkategorie txt, GFklasse txt, GFfiletype txt, GFAart txt, GFAvorlage txt, GFAjournal integer DEFAULT 0,
  GFAstoreid bigint DEFAULT 0);

-- Participants of a case; Insert_GFALL_VTL_nocheck does not check for doubles, so no key.
CREATE TABLE GFALL_VTL (GFVgfnummer bigint, GFVadnr bigint, GFVsort txt, GFVzuskennz txt, GFVkopie integer DEFAULT 0);
CREATE INDEX gfall_vtl_gfnummer ON GFALL_VTL (GFVgfnummer);

CREATE TABLE SYSTORE (STstoreid bigint PRIMARY KEY, SThnr integer DEFAULT 0, STtitel txt, STdatum timestamp, STfileorig txt,
  STfilename txt, STfilesize bigint DEFAULT 0, STfiletype txt, STklasse txt, STprev bigint DEFAULT 0, STnext bigint DEFAULT 0,
  STrevision integer DEFAULT 0);

CREATE TABLE PROJEKT (PJprojektnr bigint PRIMARY KEY, PJname txt, PJbereich txt, PJland2 txt, PJpwaemail txt, PJuserMNG txt);

CREATE TABLE TOPS (TOPprojektnr bigint, TOPeinheitennr txt, TOPgeschoss txt, PRIMARY KEY (TOPprojektnr, TOPeinheitennr));

-- Purchase contract of a unit: buyers KVKadnr1, KVKadnr2.
CREATE TABLE KVK (KVKprojektnr bigint, KVKeinheitennr txt, KVKadnr1 bigint DEFAULT 0, KVKadnr2 bigint DEFAULT 0,
  PRIMARY KEY (KVKprojektnr, KVKeinheitennr));

CREATE TABLE WWW (WWobjektnr txt PRIMARY KEY, WWart txt, WWprojektnr bigint DEFAULT 0, WWeinheitennr txt, WWadnr bigint DEFAULT 0);

CREATE TABLE MAENGEL (MNGid bigint PRIMARY KEY, MNGprojektnr bigint DEFAULT 0, MNGeinheitennr txt, MNGarchiviert txt,
  MNGgemeldet_am timestamp, MNGgemeldet_von txt, MNGgeschoss txt, MNGadnr bigint DEFAULT 0, MNGadnrEH bigint DEFAULT 0,
  MNGadnrERL bigint DEFAULT 0, MNGadnr2EH bigint DEFAULT 0, MNGzustaendig txt, MNGzustbereich txt, MNGarbeiten txt,
  MNGkdbrief integer DEFAULT 0, MNGgutachten integer DEFAULT 0, MNGschaden integer DEFAULT 0, MNGerledigt integer DEFAULT 0,
  MNGmangelart txt, MNGraum txt, MNGbeschreibung txt, MNGgfnummer bigint DEFAULT 0, MNGgfnrpos integer DEFAULT 0);

CREATE TABLE DOK_MNG (DMGmngid bigint, DMGstoreid bigint, PRIMARY KEY (DMGmngid, DMGstoreid));

-- Record numbers (A_BO.GetNewRecordID)
CREATE SEQUENCE seq_AD;
CREATE SEQUENCE seq_KPR;
CREATE SEQUENCE seq_GF;
CREATE SEQUENCE seq_ST;
CREATE SEQUENCE seq_MNG;
