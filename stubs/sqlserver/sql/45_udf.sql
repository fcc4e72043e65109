-- Stands in for the system's database (the childcare-management system's CorporateV10 database on
-- SQL Server), part 45: the types table's procedures and the user-defined fields
-- (G_UserDefinedField) with their values (G_UserDefinedData), as the Operations user-defined
-- fields setup (FrmUDF) and the Operations extract (OPS_UDFSchoolInput) use them.
-- types_table, user_defined_fields and user_defined_data are in 10_start.sql. Conventions: see 00_core.sql.

-- G_TypesTable_ReadByGroupNameAndTypeDescription @GroupName, @TypeDescription: the type row
-- (TypeId first: one caller reads it as a scalar).
CREATE FUNCTION g_typestable_readbygroupnameandtypedescription(groupname text, typedescription text)
RETURNS TABLE (typeid integer, groupname text, typedescription text, sortorder integer, comment text,
               active boolean, sysitem boolean)
LANGUAGE sql STABLE AS $$
    SELECT t.type_id, t.group_name, t.type_description, t.sort_order, t.comment, t.active, t.sys_item
    FROM types_table t
    WHERE lower(t.group_name) = lower(g_typestable_readbygroupnameandtypedescription.groupname)
      AND lower(t.type_description) = lower(g_typestable_readbygroupnameandtypedescription.typedescription)
    ORDER BY t.type_id
$$;

-- G_TypesTable_Insert: a new type; returns its TypeID.
CREATE FUNCTION g_typestable_insert(groupname text, typedescription text, sortorder integer, comment text,
                                    active boolean, sysitem boolean)
RETURNS TABLE (typeid integer)
LANGUAGE sql AS $$
    INSERT INTO types_table (group_name, type_description, sort_order, comment, active, sys_item)
    VALUES (groupname, typedescription, sortorder, coalesce(comment, ''), active, sysitem)
    RETURNING type_id
$$;

-- G_UserDefinedField_GetInfo: every field (the caller keeps those of its type).
CREATE FUNCTION g_userdefinedfield_getinfo()
RETURNS TABLE (userdefinedfieldid integer, userdefinedextid integer, description text, dataclass text,
               sortorder integer, tooltip text, active boolean)
LANGUAGE sql STABLE AS $$
    SELECT f.user_defined_field_id, f.user_defined_ex_tid, f.description, f.data_class, f.sort_order,
           f.tooltip, f.active
    FROM user_defined_fields f
    ORDER BY f.user_defined_ex_tid, f.sort_order, f.user_defined_field_id
$$;

-- G_UserDefinedField_Insert: a new field; returns its UserDefinedFieldID.
CREATE FUNCTION g_userdefinedfield_insert(userdefinedextid integer, description text, dataclass text,
                                          sortorder integer, tooltip text, active boolean)
RETURNS TABLE (userdefinedfieldid integer)
LANGUAGE sql AS $$
    INSERT INTO user_defined_fields (user_defined_ex_tid, description, data_class, sort_order, tooltip, active)
    VALUES (userdefinedextid, description, dataclass, sortorder, coalesce(tooltip, ''), active)
    RETURNING user_defined_field_id
$$;

-- G_UserDefinedField_Update: changes the field when it still holds the original values; returns
-- the rows changed (0 when another user changed or removed it).
CREATE FUNCTION g_userdefinedfield_update(userdefinedfieldid integer, userdefinedextid integer, description text,
                                          dataclass text, sortorder integer, tooltip text, active boolean,
                                          originaluserdefinedextid integer, originaldescription text,
                                          originaldataclass text, originalsortorder integer,
                                          originaltooltip text, originalactive boolean)
RETURNS integer
LANGUAGE sql AS $$
    WITH u AS (
        UPDATE user_defined_fields f
        SET user_defined_ex_tid = g_userdefinedfield_update.userdefinedextid,
            description = g_userdefinedfield_update.description,
            data_class = g_userdefinedfield_update.dataclass,
            sort_order = g_userdefinedfield_update.sortorder,
            tooltip = coalesce(g_userdefinedfield_update.tooltip, ''),
            active = g_userdefinedfield_update.active
        WHERE f.user_defined_field_id = g_userdefinedfield_update.userdefinedfieldid
          AND f.user_defined_ex_tid = originaluserdefinedextid
          AND f.description = originaldescription
          AND f.data_class = originaldataclass
          AND f.sort_order = originalsortorder
          AND f.tooltip = coalesce(originaltooltip, '')
          AND f.active = originalactive
        RETURNING 1)
    SELECT count(*)::integer FROM u
$$;

-- G_UserDefinedField_DeleteCascading @UserDefinedFieldID: removes the field and its values;
-- returns the fields removed.
CREATE FUNCTION g_userdefinedfield_deletecascading(userdefinedfieldid integer)
RETURNS integer
LANGUAGE sql AS $$
    WITH d AS (
        DELETE FROM user_defined_fields f
        WHERE f.user_defined_field_id = g_userdefinedfield_deletecascading.userdefinedfieldid
        RETURNING 1)
    SELECT count(*)::integer FROM d
$$;

-- The Corporate Organizer's fields on the Operations sheet: FieldID 1 the ModifiedDate record
-- ("UDF_Modified Date"), then the active numeric fields in their order as 2, 3, ... ("UDF_<name>").
CREATE FUNCTION ops_udf_titles()
RETURNS TABLE (fieldid integer, udfid integer, opsrpttitle text, isdate boolean)
LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN f.data_class = 'dat' THEN 1
                ELSE 1 + (row_number() OVER (PARTITION BY f.data_class = 'dat'
                                             ORDER BY f.sort_order, f.user_defined_field_id))::integer END,
           f.user_defined_field_id,
           CASE WHEN f.data_class = 'dat' THEN 'UDF_Modified Date' ELSE 'UDF_' || f.description END,
           f.data_class = 'dat'
    FROM user_defined_fields f
    JOIN types_table t ON t.type_id = f.user_defined_ex_tid
    WHERE lower(t.group_name) = 'userdefinedex' AND lower(t.type_description) = 'corporateorganizer'
      AND f.active
      AND ((f.data_class = 'dat' AND lower(f.description) = 'modifieddate') OR f.data_class = 'dec')
$$;

-- OPS_UDFSchoolInput: the user-defined school inputs. Table 0 (FieldID, OpsRptTitle) as
-- ops_udf_titles; table 1 (FieldID, SchoolID, Value as text) for every school: the date,
-- 1900-01-01 when none; the number, 0 when none.
CREATE FUNCTION ops_udfschoolinput()
RETURNS SETOF refcursor
LANGUAGE plpgsql AS $$
DECLARE
    titles refcursor;
    data   refcursor;
BEGIN
    OPEN titles FOR SELECT u.fieldid, u.opsrpttitle FROM ops_udf_titles() u ORDER BY u.fieldid;
    RETURN NEXT titles;
    OPEN data FOR
        SELECT u.fieldid, s.school_id AS schoolid,
               coalesce(nullif(trim(d.txt_value), ''), CASE WHEN u.isdate THEN '1900-01-01' ELSE '0' END) AS value
        FROM ops_udf_titles() u
        CROSS JOIN schools s
        LEFT JOIN user_defined_data d ON d.user_defined_field_id = u.udfid AND d.target_id = s.school_id
        ORDER BY u.fieldid, s.school_id;
    RETURN NEXT data;
END
$$;
