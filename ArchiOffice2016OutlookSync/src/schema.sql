-- The tables and columns the library reads and writes, with the fixed rows it looks up.
-- SQL Server type names; under SQLite they decide the CLR type a column reads back as
-- (UNIQUEIDENTIFIER Guid, DATETIME Date, BIT Boolean, INT Integer, SMALLINT Short).
-- Make a database with: sqlite3 archioffice.db < schema.sql

CREATE TABLE contact (contact_id UNIQUEIDENTIFIER PRIMARY KEY, contact_type VARCHAR, contact_name VARCHAR,
  name_suffix VARCHAR, salutation VARCHAR, first_name VARCHAR, middle_initial VARCHAR, last_name VARCHAR,
  clc_contact_name_display VARCHAR, company_name VARCHAR, job_title VARCHAR, misc_comments TEXT, ol_client_id INT,
  clc_primary_communication VARCHAR, clc_primarycommunication VARCHAR, clc_flag_active BIT, clc_flag_sync BIT,
  clc_flag_billing VARCHAR, clc_sync_method VARCHAR, create_date DATETIME, modify_date DATETIME, category VARCHAR,
  user_id UNIQUEIDENTIFIER, account_number VARCHAR, flag_lock BIT, misc_keywords VARCHAR, misc_referred VARCHAR,
  created_by_id UNIQUEIDENTIFIER, modified_by_id UNIQUEIDENTIFIER);

CREATE TABLE address (address_id UNIQUEIDENTIFIER PRIMARY KEY, contact_id UNIQUEIDENTIFIER, salutation VARCHAR,
  first_name VARCHAR, middle_initial VARCHAR, last_name VARCHAR, company_name VARCHAR, address1 VARCHAR,
  address2 VARCHAR, city VARCHAR, zip VARCHAR, state VARCHAR, country VARCHAR, tab_name VARCHAR, tab_number INT,
  sync_flag INT, mailing_flag BIT, ol_client_id INT);

CREATE TABLE communications (communication_id UNIQUEIDENTIFIER PRIMARY KEY, description VARCHAR, extension VARCHAR,
  contact_id UNIQUEIDENTIFIER, ol_client_id INT, communication_type_id UNIQUEIDENTIFIER, address_id UNIQUEIDENTIFIER,
  system_type_id SMALLINT, sort_order INT);

CREATE TABLE pref_communication_types (communication_type_id UNIQUEIDENTIFIER PRIMARY KEY, item_image INT, description VARCHAR);
INSERT INTO pref_communication_types VALUES
  ('c0000002-0000-0000-0000-000000000000', 2, 'Email'), ('c0000004-0000-0000-0000-000000000000', 4, 'Fax'),
  ('c0000005-0000-0000-0000-000000000000', 5, 'Home'), ('c0000007-0000-0000-0000-000000000000', 7, 'Mobile'),
  ('c0000009-0000-0000-0000-000000000000', 9, 'Pager'), ('c0000010-0000-0000-0000-000000000000', 10, 'Other'),
  ('c0000012-0000-0000-0000-000000000000', 12, 'Web'), ('c0000013-0000-0000-0000-000000000000', 13, 'Telephone');

CREATE TABLE value_lists_values (vl_values_id UNIQUEIDENTIFIER PRIMARY KEY, vl_id INT, sort_order INT, description VARCHAR);
INSERT INTO value_lists_values VALUES ('a0000019-0000-0000-0000-000000000001', 19, 1, 'Business'),
  ('a0000019-0000-0000-0000-000000000002', 19, 2, 'Home'), ('a0000019-0000-0000-0000-000000000003', 19, 3, 'Other');

CREATE TABLE contact_checkbox (contact_check_box_id UNIQUEIDENTIFIER PRIMARY KEY, contact_id UNIQUEIDENTIFIER,
  is_visible INT, sort_order INT, ol_client_id INT, vl_values_id UNIQUEIDENTIFIER, is_selected BIT);

CREATE TABLE user_table (user_id UNIQUEIDENTIFIER PRIMARY KEY, user_sync_options_id UNIQUEIDENTIFIER,
  clc_user_name VARCHAR, contact_id UNIQUEIDENTIFIER);

CREATE TABLE user_sync_options (user_sync_options_id UNIQUEIDENTIFIER PRIMARY KEY, user_id UNIQUEIDENTIFIER,
  outlook_folder VARCHAR, last_sync_contacts DATETIME, last_sync_events DATETIME, last_sync_emails DATETIME,
  email_signature_type VARCHAR, email_signature TEXT, flag_upload_attachment_on_server BIT);

CREATE TABLE user_contact (user_contact_id UNIQUEIDENTIFIER PRIMARY KEY, user_id UNIQUEIDENTIFIER,
  contact_id UNIQUEIDENTIFIER, ol_client_id INT);

CREATE TABLE user_sync_contact (user_sync_contact_id UNIQUEIDENTIFIER PRIMARY KEY, user_id UNIQUEIDENTIFIER,
  contact_id UNIQUEIDENTIFIER, flag_for_search BIT, ol_client_id INT, sync_id_outlook VARCHAR);

CREATE TABLE user_sync_event (user_sync_event_id UNIQUEIDENTIFIER PRIMARY KEY, user_id UNIQUEIDENTIFIER,
  event_id INT, flag_for_search BIT, ol_client_id INT, sync_id_outlook VARCHAR);

CREATE TABLE user_sync_email (user_sync_email_id UNIQUEIDENTIFIER PRIMARY KEY, user_id UNIQUEIDENTIFIER,
  email_id UNIQUEIDENTIFIER, ol_client_id INT, sync_id_outlook VARCHAR);

-- The all-day flags are INT: the event code reads them as the text "0" or "1".
CREATE TABLE event (event_id INT PRIMARY KEY, description TEXT, name VARCHAR, event_type_id UNIQUEIDENTIFIER,
  start_time TIME, end_time TIME, start_datetime DATETIME, end_datetime DATETIME, create_date DATETIME,
  event_date DATETIME, ol_client_id INT, clc_assigned_contact VARCHAR, clc_assigned_user VARCHAR,
  created_by_id UNIQUEIDENTIFIER, clc_eventstatus VARCHAR, flag_progress_done BIT, flag_all_day_event INT,
  all_day_event INT, clc_flag_outlook BIT, flag_repeating_event BIT, event_recurrence_id UNIQUEIDENTIFIER,
  modify_date DATETIME, clc_project_number VARCHAR, clc_project_name VARCHAR, clc_project_name_full VARCHAR,
  project_id UNIQUEIDENTIFIER, event_type VARCHAR, duration DECIMAL, ol_event_id VARCHAR);

CREATE TABLE event_type (event_type_id UNIQUEIDENTIFIER PRIMARY KEY, name VARCHAR);
INSERT INTO event_type VALUES ('00000001-0000-0000-0000-000000000000', 'Milestone'),
  ('00000002-0000-0000-0000-000000000000', 'To-Do'), ('00000003-0000-0000-0000-000000000000', 'Appointment'),
  ('00000004-0000-0000-0000-000000000000', 'Submittal'), ('00000005-0000-0000-0000-000000000000', 'RFI');

-- days_of_week holds one day code per line (0 Sunday .. 6 Saturday, 7 every day, 8 weekdays, 9 weekend).
CREATE TABLE event_recurrence (event_recurrence_id UNIQUEIDENTIFIER PRIMARY KEY, pattern VARCHAR, pattern_type INT,
  frequency INT, days_of_week VARCHAR, start_datetime DATETIME, stop_datetime DATETIME, range_type INT,
  number_of_occurrences INT, occurrence_end_by DATETIME, qualifier INT, dayofmonth INT, monthofyear INT,
  modify_date DATETIME);

CREATE TABLE event_attendee (event_attendee_id UNIQUEIDENTIFIER PRIMARY KEY, event_id INT, contact_id UNIQUEIDENTIFIER,
  clc_user_name VARCHAR, ol_client_id INT, user_id UNIQUEIDENTIFIER);

CREATE TABLE project (project_id UNIQUEIDENTIFIER PRIMARY KEY, project_number VARCHAR, project_name VARCHAR,
  folder VARCHAR NOT NULL DEFAULT '', clc_project_name_full VARCHAR);

CREATE TABLE document (document_id UNIQUEIDENTIFIER PRIMARY KEY, title VARCHAR, is_folder BIT, description TEXT,
  create_date DATETIME, modify_date DATETIME, document_date DATETIME, ol_client_id INT,
  pref_document_type_id UNIQUEIDENTIFIER, record_type VARCHAR, clc_file_type VARCHAR, clc_file_type_id UNIQUEIDENTIFIER,
  clc_file_type_icon VARCHAR, clc_file_type_icon_fullsize VARCHAR, clc_file_ext VARCHAR, document_status VARCHAR,
  doc_path VARCHAR, is_email INT, created_by_id UNIQUEIDENTIFIER, clc_project_number VARCHAR, clc_project_name VARCHAR,
  clc_project_name_full VARCHAR, file_storage_structure VARCHAR, clc_project_folder VARCHAR, is_attachment SMALLINT,
  parent_id UNIQUEIDENTIFIER, clc_project_id UNIQUEIDENTIFIER, file_name VARCHAR);

CREATE TABLE document_project (document_project_id UNIQUEIDENTIFIER PRIMARY KEY, document_id UNIQUEIDENTIFIER,
  project_id UNIQUEIDENTIFIER, ol_client_id INT);

CREATE TABLE document_contact (document_contact_id UNIQUEIDENTIFIER PRIMARY KEY, document_id UNIQUEIDENTIFIER,
  contact_id UNIQUEIDENTIFIER, ol_client_id INT, is_default_contact BIT);

CREATE TABLE email (email_id UNIQUEIDENTIFIER PRIMARY KEY, create_date DATETIME, document_id UNIQUEIDENTIFIER,
  email_bcc VARCHAR, email_cc VARCHAR, email_date DATETIME, email_html_body TEXT, email_sent_on DATETIME,
  email_status VARCHAR, email_subject VARCHAR, email_text_body TEXT, email_to VARCHAR, email_from VARCHAR,
  receive_date DATETIME, ol_client_id INT, category VARCHAR, modify_date DATETIME, email_path VARCHAR,
  created_by_id UNIQUEIDENTIFIER, clc_project_name VARCHAR);

CREATE TABLE email_attachment (email_attachment_id UNIQUEIDENTIFIER PRIMARY KEY, email_id UNIQUEIDENTIFIER,
  filepath VARCHAR, create_date DATETIME, modify_date DATETIME, created_by_id UNIQUEIDENTIFIER,
  modified_by_id UNIQUEIDENTIFIER, ol_client_id INT, document_id UNIQUEIDENTIFIER, filename_original VARCHAR,
  filename_encoded VARCHAR, filename_used VARCHAR);

CREATE TABLE pref_document_type (pref_document_type_id UNIQUEIDENTIFIER PRIMARY KEY, ext_pc VARCHAR, ext_type VARCHAR);
INSERT INTO pref_document_type VALUES ('d0000001-0000-0000-0000-000000000000', 'EML', 'E-Mail'),
  ('d0000002-0000-0000-0000-000000000000', 'TXT', 'Text'), ('d0000003-0000-0000-0000-000000000000', 'PDF', 'PDF'),
  ('d0000004-0000-0000-0000-000000000000', 'DOC,DOCX', 'Word');

CREATE TABLE sync_deleted_items (sync_id_outlook VARCHAR, contact_id UNIQUEIDENTIFIER, email_id UNIQUEIDENTIFIER,
  event_id INT, user_id UNIQUEIDENTIFIER, item_type VARCHAR);

CREATE TABLE ol_client (ol_client_id INT PRIMARY KEY, eo_version INT);
INSERT INTO ol_client VALUES (1, 0);

CREATE TABLE preferences (doc_storage_path_win VARCHAR);

CREATE TABLE AOSTable (ParamName VARCHAR PRIMARY KEY, ParamValue VARCHAR);
