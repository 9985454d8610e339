-- The office database as far as the sync library reads and writes it: the tables and columns its SQL
-- names, and the reference rows the code depends on. Accepted by SQL Server and by SQLite
-- (sqlite3 office.db < schema.sql).

CREATE TABLE contact (
    contact_id uniqueidentifier PRIMARY KEY,
    contact_name varchar(100) COLLATE NOCASE,
    contact_type varchar(50),
    ol_client_id int,
    company_name varchar(50) COLLATE NOCASE,
    category varchar(50),
    user_id uniqueidentifier,
    account_number varchar(50),
    job_title varchar(50),
    clc_primarycommunication varchar(50),
    clc_primary_communication varchar(50),
    first_name varchar(50) COLLATE NOCASE,
    last_name varchar(50) COLLATE NOCASE,
    salutation varchar(50),
    name_suffix varchar(10),
    middle_initial varchar(10),
    clc_flag_active float,
    clc_flag_sync float,
    clc_flag_billing varchar(100),
    clc_sync_method varchar(20),
    flag_lock float,
    clc_contact_name_display varchar(100) COLLATE NOCASE,
    misc_comments varchar(3000),
    misc_keywords varchar(200),
    misc_referred varchar(200),
    create_date datetime,
    modify_date datetime,
    created_by_id uniqueidentifier,
    modified_by_id uniqueidentifier
);

CREATE TABLE address (
    address_id uniqueidentifier PRIMARY KEY,
    contact_id uniqueidentifier,
    ol_client_id int,
    salutation varchar(50),
    first_name varchar(50) COLLATE NOCASE,
    middle_initial varchar(10),
    last_name varchar(50) COLLATE NOCASE,
    company_name varchar(50) COLLATE NOCASE,
    address1 varchar(60),
    address2 varchar(60),
    city varchar(30),
    zip varchar(20),
    state varchar(50),
    country varchar(50),
    tab_name varchar(20),
    tab_number int,
    sync_flag int,
    mailing_flag int,
    billing_flag int,
    directory_flag int,
    create_date datetime,
    modify_date datetime
);

CREATE TABLE communications (
    communication_id uniqueidentifier PRIMARY KEY,
    description varchar(100) COLLATE NOCASE,
    extension varchar(20),
    contact_id uniqueidentifier,
    address_id uniqueidentifier,
    communication_type_id uniqueidentifier,
    ol_client_id int,
    system_type_id int,
    sort_order int
);

CREATE TABLE pref_communication_types (
    communication_type_id uniqueidentifier PRIMARY KEY,
    description varchar(50) COLLATE NOCASE,
    item_image int
);

CREATE TABLE value_lists_values (
    vl_values_id uniqueidentifier PRIMARY KEY,
    vl_id int,
    description varchar(50),
    sort_order int
);

CREATE TABLE contact_checkbox (
    contact_check_box_id uniqueidentifier PRIMARY KEY,
    contact_id uniqueidentifier,
    vl_values_id uniqueidentifier,
    is_visible int,
    is_selected int,
    sort_order int,
    ol_client_id int
);

CREATE TABLE preferences_locale (
    preferences_locale_id uniqueidentifier PRIMARY KEY,
    contact_name_display_format varchar(100)
);

CREATE TABLE preferences (
    preferences_id uniqueidentifier PRIMARY KEY,
    preferences_locale_id uniqueidentifier,
    doc_storage_path_win varchar(260)
);

CREATE TABLE ol_client (
    ol_client_id int PRIMARY KEY,
    eo_version varchar(10)
);

CREATE TABLE user_sync_options (
    user_sync_options_id uniqueidentifier PRIMARY KEY,
    user_id uniqueidentifier,
    outlook_folder varchar(100),
    last_sync_contacts datetime,
    last_sync_events datetime,
    last_sync_emails datetime,
    email_signature_type varchar(10),
    email_signature varchar(3000),
    flag_upload_attachment_on_server int
);

CREATE TABLE user_table (
    user_id uniqueidentifier PRIMARY KEY,
    contact_id uniqueidentifier,
    clc_user_name varchar(100),
    user_sync_options_id uniqueidentifier
);

CREATE TABLE user_contact (
    user_contact_id uniqueidentifier PRIMARY KEY,
    user_id uniqueidentifier,
    contact_id uniqueidentifier,
    ol_client_id int
);

CREATE TABLE user_sync_contact (
    user_sync_contact_id uniqueidentifier PRIMARY KEY,
    user_id uniqueidentifier,
    contact_id uniqueidentifier,
    ol_client_id int,
    sync_id_outlook varchar(100),
    flag_for_search int
);

CREATE TABLE user_sync_event (
    user_sync_event_id uniqueidentifier PRIMARY KEY,
    user_id uniqueidentifier,
    event_id int,
    ol_client_id int,
    sync_id_outlook varchar(100),
    flag_for_search int
);

CREATE TABLE user_sync_email (
    user_sync_email_id uniqueidentifier PRIMARY KEY,
    user_id uniqueidentifier,
    email_id uniqueidentifier,
    ol_client_id int,
    sync_id_outlook varchar(100)
);

CREATE TABLE sync_deleted_items (
    sync_id_outlook varchar(100),
    user_id uniqueidentifier,
    item_type varchar(20),
    contact_id uniqueidentifier,
    event_id int,
    email_id uniqueidentifier
);

CREATE TABLE project (
    project_id uniqueidentifier PRIMARY KEY,
    project_number varchar(50) COLLATE NOCASE,
    project_name varchar(100) COLLATE NOCASE,
    clc_project_name_full varchar(150),
    folder varchar(100)
);

CREATE TABLE event_type (
    event_type_id uniqueidentifier PRIMARY KEY,
    name varchar(30)
);

CREATE TABLE event (
    event_id int PRIMARY KEY,
    event_type_id uniqueidentifier,
    event_type varchar(30),
    name varchar(100) COLLATE NOCASE,
    description varchar(1000),
    start_time datetime,
    end_time datetime,
    start_datetime datetime,
    end_datetime datetime,
    event_date datetime,
    create_date datetime,
    modify_date datetime,
    duration float,
    all_day_event int,
    flag_all_day_event int,
    flag_progress_done int,
    flag_repeating_event int,
    clc_flag_outlook int,
    clc_eventstatus varchar(20),
    clc_assigned_contact varchar(100),
    clc_assigned_user varchar(100),
    created_by_id uniqueidentifier,
    ol_client_id int,
    ol_event_id varchar(100),
    event_recurrence_id uniqueidentifier,
    project_id uniqueidentifier,
    clc_project_number varchar(50) COLLATE NOCASE,
    clc_project_name varchar(100) COLLATE NOCASE,
    clc_project_name_full varchar(150)
);

CREATE TABLE event_recurrence (
    event_recurrence_id uniqueidentifier PRIMARY KEY,
    pattern varchar(10),
    pattern_type int,
    frequency int,
    days_of_week varchar(20),
    start_datetime datetime,
    stop_datetime datetime,
    range_type int,
    number_of_occurrences int,
    occurrence_end_by datetime,
    qualifier int,
    dayofmonth int,
    monthofyear int,
    modify_date datetime
);

CREATE TABLE event_attendee (
    event_attendee_id uniqueidentifier PRIMARY KEY,
    event_id int,
    contact_id uniqueidentifier,
    user_id uniqueidentifier,
    clc_user_name varchar(100),
    ol_client_id int
);

CREATE TABLE email (
    email_id uniqueidentifier PRIMARY KEY,
    document_id uniqueidentifier,
    create_date datetime,
    modify_date datetime,
    email_date datetime,
    email_sent_on datetime,
    receive_date datetime,
    email_bcc varchar(1000),
    email_cc varchar(1000),
    email_to varchar(1000),
    email_from varchar(100),
    email_subject varchar(200),
    email_text_body varchar(8000),
    email_html_body varchar(8000),
    email_status varchar(300),
    email_path varchar(260),
    category varchar(50),
    clc_project_name varchar(100),
    ol_client_id int,
    created_by_id uniqueidentifier
);

CREATE TABLE email_attachment (
    email_attachment_id uniqueidentifier PRIMARY KEY,
    email_id uniqueidentifier,
    document_id uniqueidentifier,
    filepath varchar(260),
    filename_original varchar(260),
    filename_encoded varchar(260),
    filename_used varchar(260),
    create_date datetime,
    modify_date datetime,
    created_by_id uniqueidentifier,
    modified_by_id uniqueidentifier,
    ol_client_id int
);

CREATE TABLE pref_document_type (
    pref_document_type_id uniqueidentifier PRIMARY KEY,
    ext_pc varchar(100),
    ext_type varchar(50)
);

CREATE TABLE document (
    document_id uniqueidentifier PRIMARY KEY,
    parent_id uniqueidentifier,
    pref_document_type_id uniqueidentifier,
    title varchar(200) COLLATE NOCASE,
    description varchar(8000),
    file_name varchar(260),
    doc_path varchar(260),
    file_storage_structure varchar(260),
    record_type varchar(20),
    document_status varchar(20),
    clc_file_type varchar(50),
    clc_file_type_id uniqueidentifier,
    clc_file_type_icon varchar(100),
    clc_file_type_icon_fullsize varchar(100),
    clc_file_ext varchar(20),
    clc_project_id uniqueidentifier,
    clc_project_number varchar(50),
    clc_project_name varchar(100),
    clc_project_name_full varchar(150),
    clc_project_folder varchar(100),
    is_email int,
    is_folder int,
    is_attachment int,
    create_date datetime,
    modify_date datetime,
    document_date datetime,
    created_by_id uniqueidentifier,
    ol_client_id int
);

CREATE TABLE document_contact (
    document_contact_id uniqueidentifier PRIMARY KEY,
    document_id uniqueidentifier,
    contact_id uniqueidentifier,
    is_default_contact int,
    ol_client_id int
);

CREATE TABLE document_project (
    document_project_id uniqueidentifier PRIMARY KEY,
    document_id uniqueidentifier,
    project_id uniqueidentifier,
    ol_client_id int
);

-- Communication types: item_image holds the gCommunicationType value.
INSERT INTO pref_communication_types (communication_type_id, description, item_image) VALUES ('00000001-0000-0000-0000-0000000000c1', 'Business Phone', 1);
INSERT INTO pref_communication_types (communication_type_id, description, item_image) VALUES ('00000002-0000-0000-0000-0000000000c1', 'Business 2', 2);
INSERT INTO pref_communication_types (communication_type_id, description, item_image) VALUES ('00000003-0000-0000-0000-0000000000c1', 'Mobile', 3);
INSERT INTO pref_communication_types (communication_type_id, description, item_image) VALUES ('00000004-0000-0000-0000-0000000000c1', 'EMail', 4);
INSERT INTO pref_communication_types (communication_type_id, description, item_image) VALUES ('00000005-0000-0000-0000-0000000000c1', 'Fax', 5);
INSERT INTO pref_communication_types (communication_type_id, description, item_image) VALUES ('00000006-0000-0000-0000-0000000000c1', 'Home Phone', 6);
INSERT INTO pref_communication_types (communication_type_id, description, item_image) VALUES ('00000007-0000-0000-0000-0000000000c1', 'Pager', 7);
INSERT INTO pref_communication_types (communication_type_id, description, item_image) VALUES ('00000008-0000-0000-0000-0000000000c1', 'Main Phone', 8);
INSERT INTO pref_communication_types (communication_type_id, description, item_image) VALUES ('00000009-0000-0000-0000-0000000000c1', 'Web Site', 9);

-- Event types, with the ids of gf_GetEventTypeID.
INSERT INTO event_type (event_type_id, name) VALUES ('00000001-0000-0000-0000-000000000000', 'Milestone');
INSERT INTO event_type (event_type_id, name) VALUES ('00000002-0000-0000-0000-000000000000', 'To-Do');
INSERT INTO event_type (event_type_id, name) VALUES ('00000003-0000-0000-0000-000000000000', 'Appointment');
INSERT INTO event_type (event_type_id, name) VALUES ('00000004-0000-0000-0000-000000000000', 'Submittal');
INSERT INTO event_type (event_type_id, name) VALUES ('00000005-0000-0000-0000-000000000000', 'RFI');

-- Address tabs (value list 19, read as "ADDRESSTYPE").
INSERT INTO value_lists_values (vl_values_id, vl_id, description, sort_order) VALUES ('00000001-0000-0000-0000-0000000000a1', 19, 'Business', 1);
INSERT INTO value_lists_values (vl_values_id, vl_id, description, sort_order) VALUES ('00000002-0000-0000-0000-0000000000a1', 19, 'Home', 2);
INSERT INTO value_lists_values (vl_values_id, vl_id, description, sort_order) VALUES ('00000003-0000-0000-0000-0000000000a1', 19, 'Other', 3);

-- The contact name format and the office's settings.
INSERT INTO preferences_locale (preferences_locale_id, contact_name_display_format) VALUES ('00000001-0000-0000-0000-0000000000b1', '<lastname>, <firstname>');
INSERT INTO preferences (preferences_id, preferences_locale_id, doc_storage_path_win) VALUES ('00000001-0000-0000-0000-0000000000b2', '00000001-0000-0000-0000-0000000000b1', 'Storage');
INSERT INTO ol_client (ol_client_id, eo_version) VALUES (1, '0');
