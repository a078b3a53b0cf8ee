-- The store of the Valvivio layer (PostgreSQL 15). Valvivio.DAL.Db applies this script once per
-- process; every statement is idempotent (CREATE ... IF NOT EXISTS, INSERT ... ON CONFLICT DO NOTHING).
-- Every entity table has: id uuid PRIMARY KEY, last_update timestamptz (the concurrency stamp).
-- Sections run in this order; REFERENCES only to tables of the same or an earlier section.

-- == foundation ==

-- == site configuration ==

-- == people ==

-- == credentials ==

-- == panels ==

-- == elevators and ValdaVia ==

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
