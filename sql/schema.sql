-- The schema of the tables SyncMasterNET reads and writes, with the columns its code names and no
-- others. T-SQL that SQL Server and the SQL Server stand-in (stubs/SqlServer) both accept; the
-- stand-in creates each new database from this file, so every database gets all of the tables.
--
-- Settings database (the login's default database): tblDBSynk, tblSetSynk.
-- Planning database: tblEpost, tblFilter, Kopplade, tblUppdrag, tblProjektPL, tblKunder, tblSetup,
-- tblSetupBok, and one resource table per synced user, named as its tblEpost.Tabell. [RESURS] is
-- the sample: a resource (or project) table is made by copying its CREATE TABLE under that name.
-- PostID keys are plain INT: the program writes max(PostID)+1 itself.

-- The databases to sync (Startup.LoadEPSettings).
CREATE TABLE [tblDBSynk] (
  [Databas] VARCHAR(128) NOT NULL
);

-- The sync settings, one row (Startup.LoadEPSettings; the switches are numbers there).
CREATE TABLE [tblSetSynk] (
  [KatSynka] VARCHAR(255) NULL,
  [KatExcept] VARCHAR(255) NULL,
  [DataToNote] SMALLINT NOT NULL DEFAULT 0,
  [DescToNote] SMALLINT NOT NULL DEFAULT 0,
  [BusyStatus1] SMALLINT NOT NULL DEFAULT 0,
  [BusyStatus2] SMALLINT NOT NULL DEFAULT 0,
  [Duration] SMALLINT NOT NULL DEFAULT 0,
  [VisaLog] SMALLINT NOT NULL DEFAULT 0,
  [VisaPrg] SMALLINT NOT NULL DEFAULT 0,
  [DelOutlook] SMALLINT NOT NULL DEFAULT 0,
  [TypAuth] SMALLINT NOT NULL DEFAULT 0,
  [Admin] VARCHAR(255) NULL,
  [AdminSynk] VARCHAR(255) NULL,
  [Password] VARCHAR(255) NULL,
  [ClientID] VARCHAR(255) NULL,
  [TenantID] VARCHAR(255) NULL,
  [Profilnamn] VARCHAR(255) NULL,
  [OneWay] SMALLINT NOT NULL DEFAULT 0
);

-- The users whose calendars sync: Tabell names the resource table, Exchange the mailbox.
CREATE TABLE [tblEpost] (
  [PostID] INT NOT NULL PRIMARY KEY,
  [Tabell] VARCHAR(40) NULL,
  [Exchange] VARCHAR(255) NULL,
  [Sync] BIT NOT NULL DEFAULT 0
);

-- Categories (filters); read with GetInt16 and GetBoolean.
CREATE TABLE [tblFilter] (
  [Filternr] SMALLINT NOT NULL,
  [Filternamn] VARCHAR(60) NOT NULL DEFAULT '',
  [SetLedig] BIT NOT NULL DEFAULT 0
);

-- Tables shared by several resources (bookings list them in Resurser).
CREATE TABLE [Kopplade] (
  [TabellID] VARCHAR(40) NOT NULL
);

-- Projects; Tabell names the project's booking table, laid out as [RESURS].
CREATE TABLE [tblUppdrag] (
  [PostID] INT NOT NULL PRIMARY KEY,
  [UppdragTxt] VARCHAR(255) NULL,
  [Tabell] VARCHAR(40) NULL,
  [Beskrivning] TEXT NULL,
  [Offert] SMALLINT NOT NULL DEFAULT 0,
  [ProjektID] VARCHAR(40) NULL,
  [ProjektPL] SMALLINT NULL DEFAULT 0,
  [Deleted] BIT NOT NULL DEFAULT 0,
  [Startdatum] DATETIME NULL,
  [Slutdatum] DATETIME NULL
);

-- Project managers.
CREATE TABLE [tblProjektPL] (
  [PostID] INT NOT NULL PRIMARY KEY,
  [Namn] VARCHAR(60) NULL
);

-- Customers (ProgramSQL.Kundinfo).
CREATE TABLE [tblKunder] (
  [PostID] INT NOT NULL PRIMARY KEY,
  [Kundnummer] VARCHAR(20) NULL,
  [Kund] VARCHAR(60) NULL,
  [Adress] VARCHAR(60) NULL,
  [Adress2] VARCHAR(60) NOT NULL DEFAULT '',
  [Postnr] VARCHAR(10) NULL,
  [Ort] VARCHAR(40) NULL,
  [Kontakt] VARCHAR(60) NULL,
  [Tel arbete] VARCHAR(30) NULL,
  [Tel mobil] VARCHAR(30) NOT NULL DEFAULT '',
  [Epost] VARCHAR(255) NOT NULL DEFAULT ''
);

-- Planning settings, one row; HämtaSetup16 reads them with GetInt16 and adds a missing column.
CREATE TABLE [tblSetup] (
  [ArbTidStart] SMALLINT NULL,
  [ArbTidSlut] SMALLINT NULL
);

-- Booking texts, one row; HämtaSetupBok reads them with GetString.
CREATE TABLE [tblSetupBok] (
  [Info17] VARCHAR(255) NOT NULL DEFAULT '',
  [Info18] VARCHAR(255) NOT NULL DEFAULT '',
  [Info42] VARCHAR(255) NOT NULL DEFAULT '',
  [Info43] VARCHAR(255) NOT NULL DEFAULT ''
);

-- A resource's bookings (also the layout of project and linked tables). Types follow the
-- parameters of modSynka.SetColData; Startkl/Slutkl/Larmkl are packed clock times.
CREATE TABLE [RESURS] (
  [PostID] INT NOT NULL PRIMARY KEY,
  [Startdatum] DATETIME NULL,
  [Slutdatum] DATETIME NULL,
  [KvittDatum] DATETIME NULL,
  [Text] VARCHAR(60) NULL,
  [Tid] SMALLINT NULL DEFAULT 0,
  [Aktiv] SMALLINT NULL DEFAULT 0,
  [Startkl] SMALLINT NULL DEFAULT 0,
  [Slutkl] SMALLINT NULL DEFAULT 0,
  [Larmkl] SMALLINT NULL DEFAULT 0,
  [Helg] SMALLINT NULL DEFAULT 0,
  [Tabell] VARCHAR(40) NULL,
  [Post] INT NULL DEFAULT 0,
  [Prioritet] SMALLINT NULL DEFAULT 0,
  [Repetera] INT NULL DEFAULT 0,
  [Deadline] SMALLINT NULL DEFAULT 0,
  [DateDeadline] DATETIME NULL,
  [Filter] SMALLINT NULL DEFAULT 0,
  [Uppdrag] SMALLINT NULL DEFAULT 0,
  [Uppref] INT NULL DEFAULT 0,
  [DebTid] INT NULL DEFAULT 0,
  [Resurs] INT NULL DEFAULT 0,
  [Resurser] TEXT NULL,
  [OrigStartdatum] DATETIME NULL,
  [OrigSlutdatum] DATETIME NULL,
  [OrigTid] SMALLINT NULL DEFAULT 0,
  [Anteckning] TEXT NULL,
  [Duration] INT NULL DEFAULT 0,
  [Planned] INT NULL DEFAULT 0,
  [Created] VARCHAR(30) NULL,
  [CreatedTime] DATETIME NULL,
  [LastModified] VARCHAR(30) NULL,
  [LastModTime] DATETIME NULL,
  [Parent] INT NULL DEFAULT 0,
  [Summaryref] INT NULL DEFAULT 0,
  [Summary] SMALLINT NULL DEFAULT 0,
  [WBS] VARCHAR(17) NULL,
  [WBSID] SMALLINT NULL DEFAULT 0,
  [Disposition] INT NULL DEFAULT 0,
  [VisaTim] BIT NULL DEFAULT 0,
  [Kostnad] FLOAT NULL DEFAULT 0,
  [Ledig] SMALLINT NULL DEFAULT 0,
  [Levererad] SMALLINT NULL DEFAULT 0,
  [Fakturerad] SMALLINT NULL DEFAULT 0,
  [Checkbox3] SMALLINT NULL DEFAULT 0,
  [Checkbox4] SMALLINT NULL DEFAULT 0,
  [VerkligTid] FLOAT NULL DEFAULT 0,
  [PlanTid] INT NULL,
  [PlanModify] BIT NULL DEFAULT 0,
  [Dokument] VARCHAR(255) NULL,
  [ForegAktivitet] VARCHAR(255) NULL,
  [SerieMS] BIT NULL DEFAULT 0,
  [Kundref] INT NULL DEFAULT 0,
  [Kontaktref] INT NULL DEFAULT 0,
  [Export] SMALLINT NULL DEFAULT 0,
  [LåsDatum] BIT NULL DEFAULT 0,
  [Löpande] BIT NULL DEFAULT 0,
  [Dokref] TEXT NULL,
  [Intervall] SMALLINT NULL DEFAULT 0,
  [MånadTyp] BIT NULL DEFAULT 0,
  [MånadSteg] SMALLINT NULL DEFAULT 0,
  [MånadDag] SMALLINT NULL DEFAULT 0,
  [Veckodagar] SMALLINT NULL DEFAULT 0,
  [SerieTyp] SMALLINT NULL DEFAULT 0,
  [SerieSlut] DATETIME NULL,
  [EntryID] TEXT NULL,
  [Privat] SMALLINT NULL DEFAULT 0,
  [TypAvJobb] SMALLINT NULL DEFAULT 0,
  [Kortare] SMALLINT NULL DEFAULT 0,
  [Avdelning] VARCHAR(20) NULL,
  [HelaPerioden] BIT NULL,
  [TextHighlight] INT NULL,
  [Signatur] VARCHAR(8) NULL,
  [Kalender] SMALLINT NULL,
  [BeställtAv] VARCHAR(60) NULL,
  [Deleted] BIT NULL DEFAULT 0,
  [Plats] VARCHAR(60) NULL,
  [Arbetsorder] VARCHAR(15) NULL,
  [ExtSystem] VARCHAR(3) NULL,
  [Ordernr] VARCHAR(20) NULL,
  [PrelBokad] SMALLINT NULL DEFAULT 0,
  [PlanStopp] SMALLINT NULL DEFAULT 0,
  [KlarOkvitt] SMALLINT NULL DEFAULT 0,
  [ImportDate] DATETIME NULL,
  [BundleRef] INT NULL DEFAULT 0,
  [InternRef] INT NULL DEFAULT 0,
  [Milestone] INT NULL,
  [BeredningKlar] SMALLINT NULL DEFAULT 0,
  [Planerad] SMALLINT NULL DEFAULT 0
);
