-- The archive database: one row a scanned page, as the scanning utility indexes it.
-- Make it with: sqlite3 archive.mdb < archive.sql
-- Flags are Jet Yes/No fields, stored -1 (True) and 0 (False).
PRAGMA journal_mode = WAL;
CREATE TABLE archive (
    RecordId INTEGER PRIMARY KEY AUTOINCREMENT,
    SerialNumber TEXT COLLATE NOCASE,
    templateid TEXT COLLATE NOCASE DEFAULT 'Unknown',
    Processed INTEGER NOT NULL DEFAULT 0,
    ProcessedWhen DATETIME,
    Created DATETIME DEFAULT CURRENT_TIMESTAMP,
    SAS_Status INTEGER,
    SAS_ToProcess DATETIME,
    consolidated INTEGER NOT NULL DEFAULT 0,
    imagereference TEXT, filename TEXT, cabfilename TEXT, description TEXT, mem01 TEXT,
    drawingnumber TEXT, revisionnumber TEXT, sheetnumber TEXT,
    -- planning flags that PopulateTemplateIDs (1.3) reads
    is_PlanningApplication INTEGER NOT NULL DEFAULT 0,
    is_HouseholderApplication INTEGER NOT NULL DEFAULT 0,
    is_ListedBuildingApplication INTEGER NOT NULL DEFAULT 0,
    is_ldc191Application INTEGER NOT NULL DEFAULT 0,
    is_ldc192Application INTEGER NOT NULL DEFAULT 0,
    is_WoodlandApplication INTEGER NOT NULL DEFAULT 0,
    is_AdvertisementConsentApplication INTEGER NOT NULL DEFAULT 0,
    -- planning flags that GetApplicationType reads (is_planningapplication is the one above)
    is_householder INTEGER NOT NULL DEFAULT 0,
    is_advertisementconsent INTEGER NOT NULL DEFAULT 0,
    is_listedbuilding INTEGER NOT NULL DEFAULT 0,
    is_ldc191 INTEGER NOT NULL DEFAULT 0,
    is_ldc192 INTEGER NOT NULL DEFAULT 0,
    is_woodland INTEGER NOT NULL DEFAULT 0,
    -- building-control flags (1.2)
    is_fullplans INTEGER NOT NULL DEFAULT 0,
    is_buildingnotice INTEGER NOT NULL DEFAULT 0,
    is_regularisationCert INTEGER NOT NULL DEFAULT 0,
    is_replacementDandW INTEGER NOT NULL DEFAULT 0,
    -- answers: applicant, agent, location
    App_title TEXT, APP_FORENAME TEXT, APP_SURNAME TEXT, APP_add1 TEXT, APP_add2 TEXT,
    APP_add3 TEXT, APP_add4 TEXT, APP_postcode TEXT, APP_tel TEXT, APP_fax TEXT, APP_email TEXT,
    Age_title TEXT, Age_foreNAME TEXT, Age_SURNAME TEXT, age_add1 TEXT, age_add2 TEXT,
    age_add3 TEXT, age_add4 TEXT, age_postcode TEXT, age_tel TEXT, age_fax TEXT, age_email TEXT,
    loc_add1 TEXT, loc_add2 TEXT, loc_add3 TEXT, loc_add4 TEXT, loc_postcode TEXT,
    loc_tel TEXT, loc_fax TEXT, loc_email TEXT,
    -- the work and the building-control forms' own questions
    work_desc TEXT, EST_COST TEXT, WORK_DATE TEXT, lantac TEXT, proposeduse TEXT,
    numberofstoreys TEXT, commencement_date TEXT, add_info TEXT, FIREACT TEXT, CONSENT TEXT,
    NEW_BUILDING TEXT, PRESENTUSE TEXT, PREVIOUSUSE TEXT, SERVICES_WATER TEXT, SERVICES_FOUL TEXT,
    SERVICES_SURFACE_WATER TEXT, PLANNING_PERMISSION TEXT, PLANNING_PERMISSION_NUMBER TEXT,
    GLAZING_TYPE TEXT, GLAZING_GAP TEXT, GLAZING_GAP_GAS TEXT
);
