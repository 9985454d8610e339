-- Rows for trying the tool (see the README): one user who syncs two contacts and three events, a
-- project, and an e-mail with its document. Load after schema.sql.

-- The user, whose own contact is Pat Owner, and the user's sync options (Outlook base folder).
INSERT INTO user_table (user_id, contact_id, clc_user_name, user_sync_options_id) VALUES ('11111111-1111-1111-1111-111111111111', 'aaaaaaaa-0000-0000-0000-000000000009', 'Pat Owner', '22222222-2222-2222-2222-222222222222');
INSERT INTO user_sync_options (user_sync_options_id, user_id, outlook_folder, email_signature_type, email_signature, flag_upload_attachment_on_server) VALUES ('22222222-2222-2222-2222-222222222222', '11111111-1111-1111-1111-111111111111', 'Personal Folders', 'TEXT', 'Pat Owner', 0);
INSERT INTO contact (contact_id, first_name, last_name, clc_contact_name_display, clc_flag_sync, modify_date) VALUES ('aaaaaaaa-0000-0000-0000-000000000009', 'Pat', 'Owner', 'Owner, Pat', 1, '2026-11-01 08:00:00');

-- Contacts, each with a business address marked for sync and its phone and e-mail.
INSERT INTO contact (contact_id, first_name, last_name, clc_contact_name_display, job_title, clc_flag_sync, create_date, modify_date) VALUES ('aaaaaaaa-0000-0000-0000-000000000001', 'Jane', 'Doe', 'Doe, Jane', 'Architect', 1, '2026-10-01 08:00:00', '2026-11-01 08:00:00');
INSERT INTO address (address_id, contact_id, first_name, last_name, address1, city, state, zip, country, tab_name, tab_number, sync_flag) VALUES ('bbbbbbbb-0000-0000-0000-000000000001', 'aaaaaaaa-0000-0000-0000-000000000001', 'Jane', 'Doe', '1 Main St', 'Springfield', 'IL', '62701', 'USA', 'Business', 1, 1);
INSERT INTO communications (communication_id, contact_id, address_id, communication_type_id, description, system_type_id, sort_order) VALUES ('cccccccc-0000-0000-0000-000000000001', 'aaaaaaaa-0000-0000-0000-000000000001', 'bbbbbbbb-0000-0000-0000-000000000001', '00000004-0000-0000-0000-0000000000c1', 'jane@acme.org', 4, 1);
INSERT INTO communications (communication_id, contact_id, address_id, communication_type_id, description, system_type_id, sort_order) VALUES ('cccccccc-0000-0000-0000-000000000002', 'aaaaaaaa-0000-0000-0000-000000000001', 'bbbbbbbb-0000-0000-0000-000000000001', '00000001-0000-0000-0000-0000000000c1', '555-0100', 1, 2);

INSERT INTO contact (contact_id, first_name, last_name, company_name, clc_contact_name_display, job_title, clc_flag_sync, create_date, modify_date) VALUES ('aaaaaaaa-0000-0000-0000-000000000002', 'Bob', 'Roe', 'Roe Builders', 'Roe, Bob', 'Contractor', 1, '2026-10-01 08:00:00', '2026-11-01 08:00:00');
INSERT INTO address (address_id, contact_id, first_name, last_name, company_name, address1, city, state, zip, tab_name, tab_number, sync_flag) VALUES ('bbbbbbbb-0000-0000-0000-000000000002', 'aaaaaaaa-0000-0000-0000-000000000002', 'Bob', 'Roe', 'Roe Builders', '7 Oak Ave', 'Shelbyville', 'IL', '62565', 'Business', 1, 1);
INSERT INTO communications (communication_id, contact_id, address_id, communication_type_id, description, system_type_id, sort_order) VALUES ('cccccccc-0000-0000-0000-000000000003', 'aaaaaaaa-0000-0000-0000-000000000002', 'bbbbbbbb-0000-0000-0000-000000000002', '00000004-0000-0000-0000-0000000000c1', 'bob@roe.org', 4, 1);
INSERT INTO communications (communication_id, contact_id, address_id, communication_type_id, description, system_type_id, sort_order) VALUES ('cccccccc-0000-0000-0000-000000000004', 'aaaaaaaa-0000-0000-0000-000000000002', 'bbbbbbbb-0000-0000-0000-000000000002', '00000003-0000-0000-0000-0000000000c1', '555-0199', 3, 2);

INSERT INTO user_sync_contact (user_sync_contact_id, user_id, contact_id, flag_for_search) VALUES ('dddddddd-0000-0000-0000-000000000001', '11111111-1111-1111-1111-111111111111', 'aaaaaaaa-0000-0000-0000-000000000001', 1);
INSERT INTO user_sync_contact (user_sync_contact_id, user_id, contact_id, flag_for_search) VALUES ('dddddddd-0000-0000-0000-000000000002', '11111111-1111-1111-1111-111111111111', 'aaaaaaaa-0000-0000-0000-000000000002', 1);

-- A project.
INSERT INTO project (project_id, project_number, project_name, clc_project_name_full, folder) VALUES ('eeeeeeee-0000-0000-0000-000000000001', 'P-12', 'Main St', 'P-12: Main St', 'P12');

-- Events: an appointment of the project with Jane as attendee, a to-do, and a weekly site visit.
INSERT INTO event (event_id, event_type_id, name, description, start_datetime, end_datetime, event_date, duration, flag_all_day_event, project_id, clc_project_number, clc_project_name, modify_date) VALUES (1, '00000003-0000-0000-0000-000000000000', 'Kickoff', 'agenda', '2026-12-01 09:00:00', '2026-12-01 10:30:00', '2026-12-01 00:00:00', 1.5, 0, 'eeeeeeee-0000-0000-0000-000000000001', 'P-12', 'Main St', '2026-11-01 08:00:00');
INSERT INTO event_attendee (event_attendee_id, event_id, contact_id) VALUES ('efefefef-0000-0000-0000-000000000001', 1, 'aaaaaaaa-0000-0000-0000-000000000001');
INSERT INTO event (event_id, event_type_id, name, start_datetime, end_datetime, event_date, flag_progress_done, clc_eventstatus, modify_date) VALUES (2, '00000002-0000-0000-0000-000000000000', 'Send plans', '2026-12-02 09:00:00', '2026-12-04 09:00:00', '2026-12-02 00:00:00', 0, 'Pending', '2026-11-01 08:00:00');
INSERT INTO event (event_id, event_type_id, name, start_datetime, end_datetime, event_date, flag_repeating_event, event_recurrence_id, modify_date) VALUES (3, '00000003-0000-0000-0000-000000000000', 'Site visit', '2026-12-07 14:00:00', '2026-12-07 15:00:00', '2026-12-07 00:00:00', 1, 'ffffffff-0000-0000-0000-000000000001', '2026-11-01 08:00:00');
INSERT INTO event_recurrence (event_recurrence_id, pattern, pattern_type, frequency, days_of_week, start_datetime, stop_datetime, range_type, number_of_occurrences, modify_date) VALUES ('ffffffff-0000-0000-0000-000000000001', 'Weekly', 2, 1, '1' || char(10) || '3', '2026-12-07 14:00:00', '2027-01-06 15:00:00', 2, 6, '2026-11-01 08:00:00');
INSERT INTO user_sync_event (user_sync_event_id, user_id, event_id, flag_for_search) VALUES ('dddddddd-0000-0000-0000-000000000011', '11111111-1111-1111-1111-111111111111', 1, 1);
INSERT INTO user_sync_event (user_sync_event_id, user_id, event_id, flag_for_search) VALUES ('dddddddd-0000-0000-0000-000000000012', '11111111-1111-1111-1111-111111111111', 2, 1);
INSERT INTO user_sync_event (user_sync_event_id, user_id, event_id, flag_for_search) VALUES ('dddddddd-0000-0000-0000-000000000013', '11111111-1111-1111-1111-111111111111', 3, 1);

-- An e-mail to Jane, filed as a document of hers.
INSERT INTO email (email_id, document_id, email_subject, email_text_body, email_to, email_from, create_date, modify_date) VALUES ('abababab-0000-0000-0000-000000000001', 'cdcdcdcd-0000-0000-0000-000000000001', 'Plans', 'Please find the plans attached.', 'jane@acme.org', 'pat@owner.org', '2026-11-02 09:00:00', '2026-11-02 09:00:00');
INSERT INTO document (document_id, title, description, record_type, is_email, create_date, modify_date) VALUES ('cdcdcdcd-0000-0000-0000-000000000001', 'Plans', 'Please find the plans attached.', 'Document', 1, '2026-11-02 09:00:00', '2026-11-02 09:00:00');
INSERT INTO document_contact (document_contact_id, document_id, contact_id, is_default_contact) VALUES ('dcdcdcdc-0000-0000-0000-000000000001', 'cdcdcdcd-0000-0000-0000-000000000001', 'aaaaaaaa-0000-0000-0000-000000000001', 1);
