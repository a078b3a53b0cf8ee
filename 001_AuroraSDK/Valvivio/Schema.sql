-- The store of the Valvivio layer (PostgreSQL 15). Valvivio.DAL.Db applies this script once per
-- process; every statement is idempotent (CREATE ... IF NOT EXISTS, INSERT ... ON CONFLICT DO NOTHING).
-- Every entity table has: id uuid PRIMARY KEY, last_update timestamptz (the concurrency stamp).
-- Sections run in this order; REFERENCES only to tables of the same or an earlier section.

-- == foundation ==
CREATE TABLE IF NOT EXISTS site (
    id uuid PRIMARY KEY, name text, last_update timestamptz);
CREATE TABLE IF NOT EXISTS app_user (
    id uuid PRIMARY KEY, name text NOT NULL UNIQUE, password_hash text NOT NULL,
    requires_password_reset boolean NOT NULL DEFAULT false, is_master boolean NOT NULL DEFAULT false,
    last_update timestamptz);
CREATE TABLE IF NOT EXISTS user_role (
    user_id uuid NOT NULL REFERENCES app_user(id) ON DELETE CASCADE, role text NOT NULL,
    PRIMARY KEY (user_id, role));
CREATE TABLE IF NOT EXISTS user_site (
    user_id uuid NOT NULL REFERENCES app_user(id) ON DELETE CASCADE,
    site_id uuid NOT NULL REFERENCES site(id) ON DELETE CASCADE, PRIMARY KEY (user_id, site_id));
CREATE TABLE IF NOT EXISTS app_settings (
    id uuid PRIMARY KEY, auto_generate_pin boolean NOT NULL DEFAULT false,
    password_expiration integer NOT NULL DEFAULT 0, complex_passwords_enabled boolean NOT NULL DEFAULT false,
    allowed_login_attempts integer NOT NULL DEFAULT 0, auto_clear_days integer NOT NULL DEFAULT 0,
    auto_clear_all boolean NOT NULL DEFAULT false, kaba_integrated_mode boolean NOT NULL DEFAULT false,
    large_card_mode boolean NOT NULL DEFAULT false, auto_delete_on_expiry integer NOT NULL DEFAULT 0,
    auto_logout_time integer NOT NULL DEFAULT 0, extended_pin boolean NOT NULL DEFAULT false,
    last_update timestamptz);
CREATE TABLE IF NOT EXISTS license (
    id uuid PRIMARY KEY, license_type integer NOT NULL UNIQUE, license_body text, unlock_code text,
    is_registered boolean NOT NULL DEFAULT false, last_update timestamptz);
CREATE TABLE IF NOT EXISTS application_contact (
    id uuid PRIMARY KEY, contact_type integer NOT NULL UNIQUE, is_registered boolean NOT NULL DEFAULT false,
    name text, address text, city text, province text, postal_code text, country text, contact_name text,
    email_address text, phone_number text, web_site text, last_update timestamptz);
CREATE TABLE IF NOT EXISTS communication_server (
    id uuid PRIMARY KEY, name text, listen_port integer DEFAULT 3001,
    encryption_length integer DEFAULT 256, encryption_key text, output_file_path text,
    udp_remote_host text, udp_remote_port integer, udp_local_host text, udp_local_port integer,
    last_update timestamptz);
CREATE TABLE IF NOT EXISTS database_maintenance (
    id uuid PRIMARY KEY, backup_location text, last_update timestamptz);
INSERT INTO app_settings (id, last_update) VALUES ('00000000-0000-0000-0000-000000000001', now()) ON CONFLICT DO NOTHING;
INSERT INTO database_maintenance (id, last_update) VALUES ('00000000-0000-0000-0000-000000000001', now()) ON CONFLICT DO NOTHING;
INSERT INTO license (id, license_type, last_update) VALUES
    ('00000000-0000-0000-0000-000000000010', 0, now()), ('00000000-0000-0000-0000-000000000014', 4, now())
    ON CONFLICT DO NOTHING;
INSERT INTO application_contact (id, contact_type, last_update) VALUES
    ('00000000-0000-0000-0000-000000000020', 0, now()), ('00000000-0000-0000-0000-000000000021', 1, now())
    ON CONFLICT DO NOTHING;
-- The Master user (password "master"), in every role and enrolled in every site.
INSERT INTO app_user (id, name, password_hash, is_master, last_update) VALUES
    ('00000000-0000-0000-0000-000000000001', 'Master',
     encode(sha256(convert_to(lower('Master') || ':' || 'master', 'UTF8')), 'hex'), true, now())
    ON CONFLICT DO NOTHING;

-- == site configuration ==
CREATE TABLE IF NOT EXISTS access_group (
    id uuid PRIMARY KEY,
    site_id uuid NOT NULL REFERENCES site(id) ON DELETE CASCADE,
    number integer NOT NULL,
    name text,
    active boolean NOT NULL DEFAULT false,
    is_visitor boolean NOT NULL DEFAULT false,
    is_valdavia boolean NOT NULL DEFAULT false,
    last_update timestamptz,
    UNIQUE (site_id, number)
);
CREATE TABLE IF NOT EXISTS time_zone (
    id uuid PRIMARY KEY,
    name text,
    global_message boolean NOT NULL DEFAULT false,
    schedule_type integer DEFAULT 0,
    last_update timestamptz
);
-- kind: 0 weekly period, 1 holiday period (holiday = index 0..2), 2 default off-time, 3 holiday off-time
CREATE TABLE IF NOT EXISTS time_zone_period (
    time_zone_id uuid NOT NULL REFERENCES time_zone(id) ON DELETE CASCADE,
    position integer NOT NULL,
    kind integer NOT NULL,
    holiday integer NOT NULL DEFAULT 0,
    day integer NOT NULL,
    end_day integer NOT NULL,
    start_time interval NOT NULL,
    end_time interval NOT NULL,
    PRIMARY KEY (time_zone_id, position)
);
CREATE TABLE IF NOT EXISTS time_zone_site (
    id uuid PRIMARY KEY,
    site_id uuid REFERENCES site(id) ON DELETE CASCADE,
    time_zone_id uuid REFERENCES time_zone(id) ON DELETE CASCADE DEFERRABLE INITIALLY DEFERRED,
    number integer,
    has_first_person_in boolean NOT NULL DEFAULT false,
    last_update timestamptz
);
CREATE TABLE IF NOT EXISTS door_group_access_level (
    id uuid PRIMARY KEY,
    site_id uuid NOT NULL REFERENCES site(id) ON DELETE CASCADE,
    group_id uuid NOT NULL REFERENCES access_group(id) ON DELETE CASCADE,
    reader_id uuid NOT NULL,
    time_zone_id uuid NOT NULL REFERENCES time_zone(id),
    last_update timestamptz
);
CREATE TABLE IF NOT EXISTS elevator_group_access_level (
    id uuid PRIMARY KEY,
    site_id uuid NOT NULL REFERENCES site(id) ON DELETE CASCADE,
    group_id uuid NOT NULL REFERENCES access_group(id) ON DELETE CASCADE,
    floor_id uuid NOT NULL,
    time_zone_id uuid NOT NULL REFERENCES time_zone(id),
    last_update timestamptz
);
CREATE TABLE IF NOT EXISTS valdavia_group_access_level (
    id uuid PRIMARY KEY,
    site_id uuid NOT NULL REFERENCES site(id) ON DELETE CASCADE,
    group_id uuid NOT NULL REFERENCES access_group(id) ON DELETE CASCADE,
    valdavia_door_id uuid NOT NULL,
    time_zone_id uuid NOT NULL REFERENCES time_zone(id),
    last_update timestamptz
);
CREATE TABLE IF NOT EXISTS door_group_schedule (
    id uuid PRIMARY KEY,
    door_group_id uuid NOT NULL,
    time_zone_id uuid NOT NULL REFERENCES time_zone(id),
    time_zone_on_mode integer NOT NULL DEFAULT 0,
    passage_mode integer NOT NULL DEFAULT 0,
    last_update timestamptz
);
-- The built-in schedules: NotApplicable (no periods), AllDay and the ValdaVia Always (every day, all day).
INSERT INTO time_zone (id, name, schedule_type, last_update) VALUES
    ('5c0e0000-0000-4000-8000-000000000001', 'Not Applicable', 0, now()),
    ('5c0e0000-0000-4000-8000-000000000002', 'All Day', 0, now()),
    ('5c0e0000-0000-4000-8000-000000000003', 'Always', 1, now())
    ON CONFLICT DO NOTHING;
INSERT INTO time_zone_period (time_zone_id, position, kind, day, end_day, start_time, end_time)
    SELECT tz.id, d, 0, d, d, make_interval(days => d), make_interval(days => d, hours => 23, mins => 59)
    FROM (VALUES ('5c0e0000-0000-4000-8000-000000000002'::uuid), ('5c0e0000-0000-4000-8000-000000000003'::uuid)) AS tz(id), generate_series(0, 6) AS d
    ON CONFLICT DO NOTHING;

-- == people ==
ALTER TABLE app_settings ADD COLUMN IF NOT EXISTS middle_name_enabled boolean NOT NULL DEFAULT false;
ALTER TABLE app_settings ADD COLUMN IF NOT EXISTS custom_person_identifier_enabled boolean NOT NULL DEFAULT false;
CREATE TABLE IF NOT EXISTS person_type (id uuid PRIMARY KEY, name text NOT NULL UNIQUE, last_update timestamptz);
INSERT INTO person_type (id, name, last_update) VALUES
    ('6c1d0c52-8c8e-4c47-9d3a-000000000001', 'Employee', clock_timestamp()),
    ('6c1d0c52-8c8e-4c47-9d3a-000000000002', 'Visitor', clock_timestamp())
    ON CONFLICT DO NOTHING;
-- Entity rows are made before their values are set, so only booleans are NOT NULL.
-- People are kept when deleted (is_deleted): later sections reference person(id).
CREATE TABLE IF NOT EXISTS person (
    id uuid PRIMARY KEY, given_name text, middle_name text, surname text,
    person_type_id uuid REFERENCES person_type(id), email text, comment text,
    is_active boolean NOT NULL DEFAULT true, accessibility boolean NOT NULL DEFAULT false,
    custom_unique_identifier text, sid text, ad_link boolean NOT NULL DEFAULT false,
    security_level integer DEFAULT 0, is_deleted boolean NOT NULL DEFAULT false,
    default_photo_id uuid, last_update timestamptz);
CREATE TABLE IF NOT EXISTS person_site (
    id uuid PRIMARY KEY, person_id uuid REFERENCES person(id), site_id uuid REFERENCES site(id) ON DELETE CASCADE,
    last_update timestamptz, UNIQUE (person_id, site_id));
CREATE TABLE IF NOT EXISTS person_photo (
    id uuid PRIMARY KEY, person_id uuid REFERENCES person(id), image bytea,
    image_type integer DEFAULT 0, extension integer DEFAULT 0, last_update timestamptz);
-- Optional fields: site_id NULL is a common field, else a field of that site.
CREATE TABLE IF NOT EXISTS optional_field (
    id uuid PRIMARY KEY, name text NOT NULL, value_type text NOT NULL DEFAULT 'System.String',
    site_id uuid REFERENCES site(id) ON DELETE CASCADE, last_update timestamptz);
CREATE TABLE IF NOT EXISTS person_optional_field (
    id uuid PRIMARY KEY, person_id uuid REFERENCES person(id),
    optional_field_id uuid REFERENCES optional_field(id) ON DELETE CASCADE, value text,
    last_update timestamptz, UNIQUE (person_id, optional_field_id));
CREATE TABLE IF NOT EXISTS visit (
    id uuid PRIMARY KEY, host_id uuid REFERENCES person(id), status integer DEFAULT 0,
    arrival timestamptz, departure timestamptz, comment text, last_update timestamptz);
CREATE TABLE IF NOT EXISTS visit_attendee (
    visit_id uuid NOT NULL REFERENCES visit(id) ON DELETE CASCADE, person_id uuid NOT NULL REFERENCES person(id),
    PRIMARY KEY (visit_id, person_id));

-- == credentials ==
-- card_number as the SDK writes it ("1234" or "BATCH-1234"); unique per credential type.
CREATE TABLE IF NOT EXISTS credential (
    id uuid PRIMARY KEY, person_id uuid REFERENCES person(id), type integer NOT NULL DEFAULT 0,
    card_number text, pin integer NOT NULL DEFAULT 0, description text,
    is_active boolean NOT NULL DEFAULT true, registration_key text, last_update timestamptz,
    UNIQUE (type, card_number));
CREATE TABLE IF NOT EXISTS credential_site (
    id uuid PRIMARY KEY, credential_id uuid NOT NULL REFERENCES credential(id) ON DELETE CASCADE,
    site_id uuid NOT NULL REFERENCES site(id) ON DELETE CASCADE, is_temporary boolean NOT NULL DEFAULT false,
    limited_uses integer, valid_from timestamp, valid_to timestamp,
    temporary_group_id uuid REFERENCES access_group(id) ON DELETE SET NULL,
    last_update timestamptz, UNIQUE (credential_id, site_id));
CREATE TABLE IF NOT EXISTS credential_site_group (
    settings_id uuid NOT NULL REFERENCES credential_site(id) ON DELETE CASCADE,
    group_id uuid NOT NULL REFERENCES access_group(id) ON DELETE CASCADE,
    PRIMARY KEY (settings_id, group_id));
-- The system's RSA key (XML, private part included) that opens mobile credential files.
CREATE TABLE IF NOT EXISTS rsa_key (id integer PRIMARY KEY CHECK (id = 1), key_xml text NOT NULL);
-- The mail server that ApplicationSettings.SMTP sends through.
CREATE TABLE IF NOT EXISTS smtp_settings (
    id integer PRIMARY KEY CHECK (id = 1), host text NOT NULL, port integer NOT NULL DEFAULT 25,
    sender text NOT NULL, user_name text, password text, enable_ssl boolean NOT NULL DEFAULT false);
INSERT INTO smtp_settings (id, host, port, sender) VALUES (1, 'localhost', 25, 'aurora@localhost') ON CONFLICT DO NOTHING;

-- == panels ==
CREATE TABLE IF NOT EXISTS panel (
    id uuid PRIMARY KEY,
    site_id uuid REFERENCES site(id) ON DELETE CASCADE,
    kind text,
    name text,
    serial_number text,
    password text,
    status integer DEFAULT 0,
    panel_type integer DEFAULT 0,
    firmware_version text,
    location text,
    regional_time_zone text,
    lockdown_status integer DEFAULT 0,
    comm_type integer DEFAULT 0,
    comms_location_id uuid REFERENCES communication_server(id) ON DELETE SET NULL,
    port integer DEFAULT 0,
    baud_rate integer DEFAULT 0,
    ip text,
    target_comms_ip text,
    failover_comms_ip text,
    master_panel_id uuid,
    last_update timestamptz
);
CREATE TABLE IF NOT EXISTS panel_device (
    id uuid PRIMARY KEY,
    panel_id uuid REFERENCES panel(id) ON DELETE CASCADE,
    kind text,
    number integer DEFAULT 0,
    name text,
    off_name text,
    armed_status integer DEFAULT 0,
    armed_status_reason integer DEFAULT 0,
    armed_status_last_update timestamp,
    status integer DEFAULT 0,
    trouble_status integer DEFAULT 0,
    timed_unlock_until timestamp,
    relay_unlock_time integer DEFAULT 5,
    timer integer DEFAULT 0,
    can_manually_pulse boolean NOT NULL DEFAULT false,
    mode integer DEFAULT 0,
    time_zone_id uuid,
    assigned_output_id uuid,
    door_id uuid,
    last_update timestamptz
);
CREATE INDEX IF NOT EXISTS panel_device_panel ON panel_device (panel_id);
CREATE TABLE IF NOT EXISTS panel_time_zone_status (
    panel_id uuid NOT NULL REFERENCES panel(id) ON DELETE CASCADE,
    number integer NOT NULL,
    status boolean NOT NULL DEFAULT false,
    PRIMARY KEY (panel_id, number)
);
CREATE TABLE IF NOT EXISTS pending_package (
    id uuid PRIMARY KEY,
    package_type integer NOT NULL,
    device_id uuid,
    panel_id uuid,
    argument text,
    status integer NOT NULL DEFAULT 1,
    date_created timestamp NOT NULL,
    date_completed timestamp,
    last_update timestamptz
);
CREATE INDEX IF NOT EXISTS pending_package_panel ON pending_package (panel_id);
CREATE INDEX IF NOT EXISTS pending_package_status ON pending_package (status);

-- == elevators and ValdaVia ==
-- Elevator banks and their floors; an ECU (a panel of kind ECU) serves one bank (bank_ecu).
CREATE TABLE IF NOT EXISTS bank (
    id uuid PRIMARY KEY,
    site_id uuid REFERENCES site(id) ON DELETE CASCADE,
    name text,
    last_update timestamptz
);
CREATE TABLE IF NOT EXISTS floor (
    id uuid PRIMARY KEY,
    bank_id uuid REFERENCES bank(id) ON DELETE CASCADE,
    number integer,
    name text,
    armed_status integer,
    status integer,
    last_update timestamptz
);
CREATE INDEX IF NOT EXISTS floor_bank ON floor (bank_id);
CREATE TABLE IF NOT EXISTS bank_ecu (
    panel_id uuid PRIMARY KEY REFERENCES panel(id) ON DELETE CASCADE,
    bank_id uuid NOT NULL REFERENCES bank(id) ON DELETE CASCADE
);
-- ValdaVia wireless locks: gateways, door groups and their doors.
CREATE TABLE IF NOT EXISTS valdavia_gateway (
    id uuid PRIMARY KEY,
    site_id uuid REFERENCES site(id) ON DELETE CASCADE,
    name text,
    connection_type integer,
    ip_address text,
    last_update timestamptz
);
CREATE TABLE IF NOT EXISTS door_group (
    id uuid PRIMARY KEY,
    site_id uuid REFERENCES site(id) ON DELETE CASCADE,
    name text,
    last_update timestamptz
);
CREATE TABLE IF NOT EXISTS valdavia_door (
    id uuid PRIMARY KEY,
    door_group_id uuid REFERENCES door_group(id) ON DELETE CASCADE,
    gateway_id uuid REFERENCES valdavia_gateway(id) ON DELETE SET NULL,
    number integer,
    name text,
    dirty boolean NOT NULL DEFAULT false,
    armed_status integer,
    armed_status_reason integer,
    status integer,
    trouble_status integer,
    lockdown_status integer,
    unlock_time integer,
    last_clock_sync timestamp,
    last_update timestamptz
);
CREATE INDEX IF NOT EXISTS valdavia_door_group ON valdavia_door (door_group_id);

-- == report ==
CREATE TABLE IF NOT EXISTS transaction_log (
    id uuid PRIMARY KEY,
    site_id uuid NOT NULL REFERENCES site(id) ON DELETE CASCADE,
    transaction_date timestamp NOT NULL,
    transaction_type integer NOT NULL,
    transaction_name text,
    alarm_type integer NOT NULL DEFAULT 0,
    device_id uuid,
    device text,
    panel text,
    person_id uuid,
    person text,
    credential_id uuid,
    credential text,
    schedule_id uuid,
    last_update timestamptz
);
