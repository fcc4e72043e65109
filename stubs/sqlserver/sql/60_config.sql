-- Stands in for the system's database (the childcare-management system's CorporateV10 database on
-- SQL Server), part 60: the Configuration menu's procedures on the saved configurations
-- (corp_configurations, created with Corp_Configurations_LastConfigDate in 10_start.sql), and the
-- user update that reports a row changed meanwhile (G_ZalneVelUser_Update, users in 10_start.sql).
-- Conventions: see 00_core.sql.

-- ---------------------------------------------------------------- saved configurations
-- Corp_Configurations_LoadAllByUserID @UserID: the user's saved configurations, newest first.
-- ("UserID" is quoted only so that the column does not clash with the parameter userid.)
CREATE FUNCTION corp_configurations_loadallbyuserid(userid integer)
RETURNS TABLE (configid integer, "UserID" integer, configdate timestamp, notes text, data text)
LANGUAGE sql STABLE AS $$
    SELECT c.config_id, c.user_id, c.config_date, c.notes, c.data
    FROM corp_configurations c
    WHERE c.user_id = corp_configurations_loadallbyuserid.userid
    ORDER BY c.config_date DESC, c.config_id DESC
$$;

-- Corp_Configurations_Insert @UserID, @ConfigDate, @Data, @Notes: stores a copy of the
-- configuration file; returns the new ConfigID.
CREATE FUNCTION corp_configurations_insert(userid integer, configdate timestamp, data text, notes text)
RETURNS TABLE (configid integer)
LANGUAGE sql AS $$
    INSERT INTO corp_configurations (user_id, config_date, data, notes)
    VALUES (corp_configurations_insert.userid, corp_configurations_insert.configdate,
            corp_configurations_insert.data, corp_configurations_insert.notes)
    RETURNING config_id
$$;

-- Corp_Configurations_DeleteByConfigID @ConfigID: deletes one saved configuration; returns the rows deleted.
CREATE FUNCTION corp_configurations_deletebyconfigid(configid integer)
RETURNS integer
LANGUAGE sql AS $$
    WITH d AS (
        DELETE FROM corp_configurations c
        WHERE c.config_id = corp_configurations_deletebyconfigid.configid
        RETURNING 1)
    SELECT count(*)::integer FROM d
$$;

-- ---------------------------------------------------------------- users
-- G_ZalneVelUser_Update: optimistic-concurrency update of a user row; it changes the row only
-- while its columns still hold the @original... values, and returns the rows changed (0 when
-- another user changed or deleted it meanwhile).
CREATE FUNCTION g_zalneveluser_update(zalneveluserid integer, title text, personid integer, identifier text,
                                      username text, usergrouptid integer, isactive boolean,
                                      originaltitle text, originalpersonid integer, originalidentifier text,
                                      originalusername text, originalusergrouptid integer, originalisactive boolean)
RETURNS integer
LANGUAGE sql AS $$
    WITH u AS (
        UPDATE users s
        SET title = g_zalneveluser_update.title,
            person_id = g_zalneveluser_update.personid,
            identifier = g_zalneveluser_update.identifier,
            user_name = g_zalneveluser_update.username,
            user_group_tid = g_zalneveluser_update.usergrouptid,
            is_active = g_zalneveluser_update.isactive
        WHERE s.user_id = g_zalneveluser_update.zalneveluserid
          AND s.title = g_zalneveluser_update.originaltitle
          AND s.person_id = g_zalneveluser_update.originalpersonid
          AND s.identifier = g_zalneveluser_update.originalidentifier
          AND s.user_name = g_zalneveluser_update.originalusername
          AND s.user_group_tid = g_zalneveluser_update.originalusergrouptid
          AND s.is_active = g_zalneveluser_update.originalisactive
        RETURNING 1)
    SELECT count(*)::integer FROM u
$$;
