-- LoggedMobile.mdb: the member's aircraft data, logs and the tables that the build fills.
CREATE TABLE CYNORENMobile (AircraftID INTEGER, Aircraft TEXT, ModeS TEXT, ModeSCountry TEXT, Registration TEXT,
  normalisedreg TEXT, ICAOTypecode TEXT, SerialNo TEXT, RegisteredOwners TEXT, OperatorFlagCode TEXT, Field TEXT,
  MuseumLocation TEXT, FKnonefield INTEGER, FKCMXO INTEGER, FleetNo TEXT, UserTag TEXT, Logged DATETIME,
  log_acCode TEXT, logunit TEXT, AircraftName TEXT, SpecialMarks TEXT, OtherReg TEXT, TailCode TEXT,
  photo BOOLEAN NOT NULL DEFAULT 0, psreg TEXT, LastModified DATETIME);
CREATE TABLE loggedhex (ID INTEGER, Registration TEXT);
CREATE TABLE Ps_Reset (Registration TEXT, AircraftID INTEGER);
CREATE TABLE logllp (ID INTEGER, Registration TEXT, Aircraft TEXT, [when] DATETIME, [Where] TEXT, Operator TEXT,
  Unit TEXT, acCode TEXT, TailCode TEXT, AircraftName TEXT, SpecialMarks TEXT, FalseReg TEXT, FleetNo TEXT,
  SerialNo TEXT, mpdo TEXT, Notes TEXT);
CREATE TABLE tbldataset (ID INTEGER PRIMARY KEY, Hex TEXT, FKcountry INTEGER, Registration TEXT, FKseries INTEGER,
  CN TEXT, FKoperator INTEGER, FKnonefield INTEGER, FKcmxo INTEGER, FleetNo TEXT, FKfront INTEGER, UID INTEGER,
  FKsp2 TEXT, FKmodel INTEGER, FKvariant INTEGER, OpComment TEXT, UseAsOp BOOLEAN NOT NULL DEFAULT 0,
  Fleetname TEXT, SpecialMarks TEXT, FalseReg TEXT, acCode TEXT, FKParent INTEGER, FKBaby INTEGER, FKChild INTEGER);
CREATE TABLE tblManufacturer (UID INTEGER PRIMARY KEY, Builder TEXT);
CREATE TABLE tblSeries (FKseries INTEGER PRIMARY KEY, code TEXT);
CREATE TABLE tblCountry (FKcountry INTEGER PRIMARY KEY, CountryName TEXT);
CREATE TABLE PRO_tbloperator (FKoperator INTEGER PRIMARY KEY, Operator TEXT);
CREATE TABLE tblnonefield (FKnonefield INTEGER PRIMARY KEY, noneField TEXT);
CREATE TABLE PRO_tblfield (FKfield INTEGER PRIMARY KEY, field TEXT);
CREATE TABLE tblModel (FKmodel INTEGER PRIMARY KEY, Model TEXT);
CREATE TABLE tblVariant (FKvariant INTEGER PRIMARY KEY, variant TEXT, FKname INTEGER);
CREATE TABLE tblNames (FKname INTEGER PRIMARY KEY, TypeName TEXT);
CREATE TABLE tblUnits (FKUnits INTEGER PRIMARY KEY, unit TEXT);
CREATE TABLE tblChildUnit (FKChild INTEGER, SubUnit INTEGER, FamilyUnit TEXT, FKtail TEXT);
CREATE TABLE tblOperatorHistory (ID INTEGER, previous TEXT);
CREATE TABLE tblmyphotos (ID INTEGER, Registration TEXT);
