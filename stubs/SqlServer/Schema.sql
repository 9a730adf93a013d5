-- Tables of the database stand-in (SQLite). The service reads the first four with its own
-- SELECTs; the procedures in SqlServer.vb write the others.
CREATE TABLE Control (ControlID INTEGER PRIMARY KEY, ControlLISImportFromDirectory TEXT, ControlLISExportToDirectory TEXT,
    ControlDLImportFromDirectory TEXT, ControlDLExportToDirectory TEXT);
INSERT INTO Control VALUES (1, '/tmp/superulisa/ToTPID/', '/tmp/superulisa/FromTPID/', '/tmp/superulisa/FromLink/', '/tmp/superulisa/ToLink/');

CREATE TABLE SuperULISAConfig (ConfigKeyName TEXT PRIMARY KEY, ConfigValue TEXT);
INSERT INTO SuperULISAConfig VALUES ('Bidirectional Active', '1');

CREATE TABLE BidiMessageConfigurations (MessageType TEXT, ItemType TEXT, MessageExport TEXT);
INSERT INTO BidiMessageConfigurations VALUES ('status', 'Slide', '1');

CREATE TABLE BiDiFilters (FilterType TEXT, FilterTableName TEXT, Export TEXT);
INSERT INTO BiDiFilters VALUES ('Protocol', 'Protocols', '1');

CREATE TABLE Patients (PatCode TEXT PRIMARY KEY, PatFirstName TEXT, PatMiddleName TEXT, PatLastName TEXT);

CREATE TABLE Cases (CaseCode TEXT, ShortText TEXT, ExternalCode TEXT, LISCode TEXT, Notes TEXT, PathologistName TEXT,
    PatCode TEXT, TPIDAdded TEXT, Completed INTEGER DEFAULT 0, Status TEXT, Location TEXT, StatusDateTime TEXT,
    StatusNotes TEXT, PRIMARY KEY (CaseCode));
CREATE TABLE Specimens (CaseCode TEXT, SpecimenCode TEXT, SpecimenType TEXT, ShortText TEXT, ExternalCode TEXT,
    LISCode TEXT, Notes TEXT, Printed INTEGER, TPIDAdded TEXT, Status TEXT, Location TEXT, StatusDateTime TEXT,
    StatusNotes TEXT, PRIMARY KEY (CaseCode, SpecimenCode));
CREATE TABLE Blocks (CaseCode TEXT, SpecimenCode TEXT, BlockCode TEXT, ShortText TEXT, ExternalCode TEXT, LISCode TEXT,
    Notes TEXT, Printed INTEGER, Printer TEXT, ExitBin TEXT, Color TEXT, TPIDAdded TEXT, Status TEXT, Location TEXT,
    StatusDateTime TEXT, StatusNotes TEXT, PRIMARY KEY (CaseCode, SpecimenCode, BlockCode));
CREATE TABLE Slides (CaseCode TEXT, SpecimenCode TEXT, BlockCode TEXT, SlideCode TEXT, ProtocolName TEXT, ShortText TEXT,
    ExternalCode TEXT, LISCode TEXT, Notes TEXT, Printed INTEGER, TPIDAdded TEXT, Status TEXT, Location TEXT,
    StatusDateTime TEXT, StatusNotes TEXT, PRIMARY KEY (CaseCode, SpecimenCode, BlockCode, SlideCode));

CREATE TABLE ListItems (ListName TEXT, ItemCode TEXT, ItemName TEXT);
INSERT INTO ListItems VALUES ('protocols', 'HE', 'Hematoxylin and eosin'), ('protocols', 'PAS', 'Periodic acid-Schiff');

CREATE TABLE Operations (OperationCode TEXT PRIMARY KEY, Acknowledged INTEGER DEFAULT 0);
INSERT INTO Operations (OperationCode) VALUES ('OP1');

CREATE TABLE OutgoingMessages (MessageID INTEGER PRIMARY KEY, FileName TEXT, MessageXML TEXT);
INSERT INTO OutgoingMessages (FileName, MessageXML) VALUES ('S0001.xml', '<ulisa><status value="staining_started"/></ulisa>');

CREATE TABLE LISMessages (MessageID INTEGER PRIMARY KEY, Message TEXT, MessageType TEXT, FileName TEXT, Path TEXT);
