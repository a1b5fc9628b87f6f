-- The metadata database: the planning forms, their pages' template ids, how each answer maps
-- into the proposal and wrapper XML, and the submission status codes.
-- Make it with: sqlite3 metadata.mdb < metadata.sql
PRAGMA journal_mode = WAL;
CREATE TABLE ApplicationForms (ID_AppForm INTEGER PRIMARY KEY, NameOfForm TEXT,
    XMLDocumentTemplate TEXT, DataSpaceXMLDocument TEXT, SendToEmailAddress TEXT);
CREATE TABLE AppFormPages (ID_AppFormPage INTEGER PRIMARY KEY, ID_AppForm INTEGER,
    TemplateID TEXT COLLATE NOCASE, PageNumber TEXT);
CREATE TABLE XMLdocFields (ID_XMLDocField INTEGER PRIMARY KEY, XMLElementName TEXT, XMLParentage TEXT);
CREATE TABLE Fields (ID_Field INTEGER PRIMARY KEY, ID_AppFormPage INTEGER, ScanImageFieldName TEXT,
    XMLElementName TEXT, XMLParentage TEXT, QuestionText TEXT, ID_XMLDocField INTEGER);
CREATE TABLE SAS_StatusCodes (ID_StatusCode INTEGER PRIMARY KEY, Description TEXT);

-- the forms named by Capture.Barcode.Planning.* in App.config
INSERT INTO ApplicationForms VALUES
    (1, 'Planning Application', 'PlanningProposal.xml', 'PlanningWrapper.xml', 'submissions@council.example'),
    (2, 'Householder Application', 'PlanningProposal.xml', 'PlanningWrapper.xml', 'submissions@council.example'),
    (3, 'Listed Building Consent', 'PlanningProposal.xml', 'PlanningWrapper.xml', 'submissions@council.example'),
    (4, 'Advertisement Consent', 'PlanningProposal.xml', 'PlanningWrapper.xml', 'submissions@council.example'),
    (5, 'Lawful Development Certificate (191)', 'PlanningProposal.xml', 'PlanningWrapper.xml', 'submissions@council.example'),
    (6, 'Lawful Development Certificate (192)', 'PlanningProposal.xml', 'PlanningWrapper.xml', 'submissions@council.example'),
    (7, 'Woodland Application', 'PlanningProposal.xml', 'PlanningWrapper.xml', 'submissions@council.example');
INSERT INTO AppFormPages VALUES
    (1, 1, '10001', '1'), (2, 2, '10011', '1'), (3, 3, '10021', '1'), (4, 4, '10031', '1'),
    (5, 5, '10041', '1'), (6, 6, '10051', '1'), (7, 7, '10061', '1');
INSERT INTO XMLdocFields VALUES (1, 'ApplicantSurname', 'Applicant'), (2, 'SiteAddress', 'Site');
-- every form's page 1 carries the same questions
INSERT INTO Fields (ID_AppFormPage, ScanImageFieldName, XMLElementName, XMLParentage, QuestionText, ID_XMLDocField)
    SELECT p.ID_AppFormPage, q.* FROM AppFormPages p, (
        SELECT 'APP_title', 'PersonTitle', 'Applicant|Contacts', 'Applicant title', NULL
        UNION ALL SELECT 'APP_SURNAME', 'PersonSurname', 'Applicant|Contacts', 'Applicant surname', 1
        UNION ALL SELECT 'loc_add1', 'Address1', 'SiteLocation', 'Site address', 2
        UNION ALL SELECT 'loc_add2', 'Address2', 'SiteLocation', 'Site town', NULL
        UNION ALL SELECT 'loc_postcode', 'Postcode', 'SiteLocation', 'Site postcode', NULL
        UNION ALL SELECT 'work_desc', 'DevelopmentDescription', 'Proposal', 'Description of the work', NULL) q;
INSERT INTO SAS_StatusCodes VALUES (0, 'Awaiting submission'), (1, 'Submitted to the planning portal'),
    (2, 'Accepted'), (3, 'Rejected');
