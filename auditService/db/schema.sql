-- The auditService's database: one table per record class of auditDAO (011), named by its TableName
-- attribute, one column per ColumnName attribute; "id" is the key of every table. The service was
-- written for MS SQL Server; PostgreSQL stands in here (auditDAL reaches it through Npgsql).
-- Create a database from this file with create-db.sh beside it.
-- The UNIQUE constraints are the names the service answers "... bereits vergeben" for (its handling
-- of a duplicate key), and the lock names: one lock per target, however many owners ask at once.

-- NamedLocksRecord
CREATE TABLE sperrungen (
  id uuid PRIMARY KEY,
  name text,
  benutzer text,
  dauer double precision,
  zeit timestamp,
  besitzerid uuid,
  UNIQUE (name)
);

-- AbsenceReasonsRecord
CREATE TABLE abwesenheitsgruende (
  id uuid PRIMARY KEY,
  grund text,
  farbe integer,
  geaendert timestamp,
  geaendertvon text
);

-- UserAbsencesRecord
CREATE TABLE benutzerabwesenheiten (
  id uuid PRIMARY KEY,
  id_benutzer uuid,
  id_abwesenheitsgrund uuid,
  jahr integer,
  tagdesjahres integer,
  stunden double precision,
  grund text,
  farbe integer,
  abwesenheitsdatum timestamp,
  angelegt timestamp,
  angelegtvon text
);

-- ExternalReferencesRecord
CREATE TABLE externereferenzen (
  id uuid PRIMARY KEY,
  id_aufgabe uuid,
  name text,
  verknuepfung text,
  geaendert timestamp,
  geaendertvon text
);

-- TimeEntriesRecord
CREATE TABLE istzeiten (
  id uuid PRIMARY KEY,
  id_aufgabe uuid,
  id_benutzer uuid,
  benutzer text,
  winlogin text,
  datum_von timestamp,
  datum_bis timestamp,
  stunden double precision,
  taetigkeit text,
  geaendert timestamp,
  geaendertvon text,
  abgerechnet boolean,
  geloescht boolean
);

-- TemplatesRecord
CREATE TABLE vorlagen (
  id uuid PRIMARY KEY,
  angelegt timestamp,
  geaendert timestamp,
  name text,
  beschreibung text,
  vorlagenbindung text,
  herstellerbindung text,
  kundenbindung text,
  version double precision,
  identitaet text
);

-- PlansRecord
CREATE TABLE planungen (
  id uuid PRIMARY KEY,
  angelegt timestamp,
  geaendert timestamp,
  angelegtvon text,
  geaendertvon text,
  name text,
  beschreibung text
);

-- AssessmentsRecord
CREATE TABLE pruefungen (
  id uuid PRIMARY KEY,
  id_vorlage uuid,
  id_planung uuid,
  id_gegenstand uuid,
  gegenstand text,
  angelegt timestamp,
  geaendert timestamp,
  angelegtvon text,
  geaendertvon text,
  geaendertdurchsync boolean,
  start timestamp,
  ende timestamp,
  status integer,
  vorlageversion double precision,
  vorlagename text,
  vorlageidentitaet text,
  beschreibung text,
  name text,
  aktiv_nichterfasst_count integer,
  aktiv_importerfasst_count integer,
  aktiv_benutzererfasst_count integer,
  aktiv_optional_count integer,
  aktiv_optionalerfasst_count integer,
  aktiv_zurwiederholung_count integer,
  aktiv_zugeordnet_count integer,
  aktiv_nichtzugeordnet_count integer,
  aktiv_variable_count integer,
  aktiv_notizen_count integer,
  aktiv_referenzen_count integer,
  aktiv_ueberarbeitungen_count integer,
  aktiv_ausblendungen_count integer,
  alle_nichterfasst_count integer,
  alle_importerfasst_count integer,
  alle_benutzererfasst_count integer,
  alle_optional_count integer,
  alle_optionalerfasst_count integer,
  alle_zurwiederholung_count integer,
  alle_zugeordnet_count integer,
  alle_nichtzugeordnet_count integer,
  alle_variable_count integer,
  alle_notizen_count integer,
  alle_referenzen_count integer,
  alle_ueberarbeitungen_count integer,
  alle_ausblendungen_count integer,
  sync_changes_total bigint,
  aufwand double precision,
  arbeitstage integer,
  UNIQUE (name)
);

-- UsersRecord
CREATE TABLE benutzer (
  id uuid PRIMARY KEY,
  name text,
  identitaet text,
  letzteanmeldung timestamp,
  geaendert timestamp,
  tagesarbeitsstunden double precision,
  UNIQUE (name)
);

-- UsergroupsRecord
CREATE TABLE benutzergruppen (
  id uuid PRIMARY KEY,
  name text,
  beschreibung text,
  UNIQUE (name)
);

-- UsergroupUserRecord
CREATE TABLE benutzergruppenbenutzer (
  id uuid PRIMARY KEY,
  id_benutzergruppe uuid,
  id_benutzer uuid
);

-- SubjectsRecord
CREATE TABLE gegenstaende (
  id uuid PRIMARY KEY,
  name text,
  beschreibung text,
  istgruppe boolean,
  parent uuid,
  angelegt timestamp,
  geaendert timestamp,
  UNIQUE (name)
);

-- DatasetsRecord
CREATE TABLE datensets (
  id uuid PRIMARY KEY,
  name text,
  beschreibung text,
  angelegt timestamp,
  geaendert timestamp,
  angelegtvon text,
  geaendertvon text,
  istgruppe boolean,
  parent uuid,
  typ integer,
  zielpunkt text,
  datenquelle text,
  elementanzahl integer,
  UNIQUE (parent, name)
);

-- ArchivesRecord
CREATE TABLE archive (
  id uuid PRIMARY KEY,
  name text,
  beschreibung text,
  istgruppe boolean,
  parent uuid,
  angelegt timestamp,
  geaendert timestamp,
  angelegtvon text,
  geaendertvon text,
  start timestamp,
  ende timestamp,
  gegenstand text,
  vorlagename text,
  vorlageversion double precision,
  vorlageidentitaet text,
  editorversion text,
  benutzerinfos text,
  aktiv_variable_count integer,
  aktiv_nichterfasst_count integer,
  aktiv_benutzererfasst_count integer,
  aktiv_importerfasst_count integer,
  aktiv_optional_count integer,
  aktiv_notizen_count integer,
  aktiv_referenzen_count integer,
  aktiv_ueberarbeitungen_count integer,
  aktiv_ausblendungen_count integer
);

-- AppointmentsRecord
CREATE TABLE termine (
  id uuid PRIMARY KEY,
  betreff text,
  beschreibung text,
  ort text,
  start timestamp,
  ende timestamp,
  ganztaegig boolean,
  label integer,
  status integer,
  typ integer,
  wiederholung text,
  erinnerung text,
  ressourcen text,
  id_serie uuid,
  anzahlwiederholungen integer,
  teilnehmer text,
  teilnehmerlogins text,
  angelegtvon text,
  geaendertvon text
);

-- AppointmentLabelsRecord
CREATE TABLE terminlabels (
  id uuid PRIMARY KEY,
  name text,
  labelkey integer,
  listindex integer,
  systemfarbe integer,
  benutzerfarbe integer,
  inlisteanzeigen boolean,
  standardlabel boolean,
  geaendert timestamp,
  geaendertvon text
);

-- AssessmentUserRecord
CREATE TABLE pruefungenbenutzer (
  id uuid PRIMARY KEY,
  id_pruefung uuid,
  id_benutzer uuid,
  aufwand double precision,
  verfuegbarkeit double precision,
  letztersync timestamp,
  benutzeraktiv boolean,
  benutzerzugeordnet_count integer,
  aktiv_benutzerzugeordnet_count integer,
  alle_benutzerzugeordnet_count integer,
  gruppenzugeordnet_count integer,
  gruppen_count integer,
  benutzererfasst_count integer
);

-- AssessmentUsergroupRecord
CREATE TABLE pruefungenbenutzergruppen (
  id uuid PRIMARY KEY,
  id_pruefung uuid,
  id_benutzergruppe uuid,
  zugeordnet_count integer,
  erfasst_count integer
);

-- VendortemplatesRecord
CREATE TABLE herstellervorlagen (
  id uuid PRIMARY KEY,
  vorlagenbindung text,
  herstellerbindung text,
  beschreibung text
);

-- VendortemplateUserRecord
CREATE TABLE herstellervorlagenbenutzer (
  id uuid PRIMARY KEY,
  id_herstellervorlage uuid,
  id_benutzer uuid
);

-- DatabaseInfoRecord
CREATE TABLE datenbankinfo (
  id uuid PRIMARY KEY,
  kundenbindung text,
  herstellerbindung text,
  lizenzdatum text,
  version text,
  bundesland text
);

-- SysteminfosRecord
CREATE TABLE systeminfos (
  id uuid PRIMARY KEY,
  sysinfo0 text,
  sysinfo1 text,
  sysinfo2 text,
  sysinfo3 text,
  sysinfod timestamp
);

-- ServiceInfoRecord
CREATE TABLE serviceinfo (
  id uuid PRIMARY KEY
);

-- RequestQueueRecord
CREATE TABLE requestqueue (
  id uuid PRIMARY KEY,
  requesttype text,
  requestduration double precision,
  requestload double precision,
  requesttime timestamp NOT NULL DEFAULT now()
);

-- VariableRiskmatrixRecord
CREATE TABLE variablenrisikomatrix (
  id uuid PRIMARY KEY
);

-- Called by every interchanger whose CanThrowBusyInfo is True before it works on a request
-- (Interchanger.BusyOnInsertIntoRequestQueue); the interchanger removes its row again when done
-- (Interchanger.DeleteFromRequestQueue). Rows older than pfDurationBeforeBusy seconds are left over
-- from requests that never finished and are dropped first. The request is queued; the service is
-- busy when the queued work, each request's expected duration weighted by its load, exceeds the
-- maximum request duration.
CREATE FUNCTION spServiceIsBusy("poRequestId" uuid, "psRequestType" text, "pfRequestDuration" double precision,
                                "pfRequestLoad" double precision, "pfMaxRequestDuration" double precision,
                                "pfDurationBeforeBusy" double precision) RETURNS boolean
LANGUAGE sql AS $$
  DELETE FROM requestqueue WHERE requesttime < now() - "pfDurationBeforeBusy" * interval '1 second';
  INSERT INTO requestqueue (id, requesttype, requestduration, requestload)
    VALUES ("poRequestId", "psRequestType", "pfRequestDuration", "pfRequestLoad");
  SELECT coalesce(sum(requestduration * requestload), 0) > "pfMaxRequestDuration" FROM requestqueue;
$$;

-- What a delete takes with it, where the manager deletes only the record: the rows linking a
-- deleted user or user group (foreign keys), and an archive group's descendants
-- (TreeArchiveController.DeleteSelectedGroup); root archives carry the empty id as parent, so a
-- trigger deletes those.
ALTER TABLE benutzergruppenbenutzer ADD FOREIGN KEY (id_benutzergruppe) REFERENCES benutzergruppen ON DELETE CASCADE,
                                    ADD FOREIGN KEY (id_benutzer) REFERENCES benutzer ON DELETE CASCADE;
ALTER TABLE pruefungenbenutzergruppen ADD FOREIGN KEY (id_benutzergruppe) REFERENCES benutzergruppen ON DELETE CASCADE;
ALTER TABLE pruefungenbenutzer ADD FOREIGN KEY (id_benutzer) REFERENCES benutzer ON DELETE CASCADE;
ALTER TABLE herstellervorlagenbenutzer ADD FOREIGN KEY (id_benutzer) REFERENCES benutzer ON DELETE CASCADE;
ALTER TABLE benutzerabwesenheiten ADD FOREIGN KEY (id_benutzer) REFERENCES benutzer ON DELETE CASCADE;

CREATE FUNCTION archive_delete_descendants() RETURNS trigger
LANGUAGE plpgsql AS $$
BEGIN
  DELETE FROM archive WHERE parent = OLD.id;
  RETURN OLD;
END $$;
CREATE TRIGGER archive_delete_descendants AFTER DELETE ON archive
  FOR EACH ROW EXECUTE FUNCTION archive_delete_descendants();
