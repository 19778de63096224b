-- Permissions check used by GetItem and Permissions.GetPermissionsEx: returns 1 when the identities in
-- @identity_list (ids separated by commas, no quotes) hold @permission_name (can_get, can_update, can_delete,
-- can_change_access) through the ACCESS rows of @permission_id, else 0. Same rule as
-- Permissions.getExistsPermissionSQL: the zone is empty or a prefix of the client's IP; the identity is in the
-- list, or is Creator for the item's creator, or Owner/Manager when owned_by_id/managed_by_id is in the list.
-- The driver replaces the $...$ names before running it (InnovatorSQLServerDatabase.AfterBeginTransaction).
CREATE FUNCTION $full_function_name$ (
  @permission_name VARCHAR(32),
  @item_id CHAR(32),
  @permission_id CHAR(32),
  @created_by_id CHAR(32),
  @managed_by_id CHAR(32),
  @owned_by_id CHAR(32),
  @identity_list VARCHAR($max_identity_list_length$),
  @user_ip VARCHAR(64),
  @user_id CHAR(32))
RETURNS INT
AS
BEGIN
  RETURN (
    SELECT CASE WHEN EXISTS (
      SELECT a.id FROM $ACCESS$ a
      WHERE a.source_id = @permission_id
        AND CASE @permission_name
              WHEN 'can_get' THEN a.can_get
              WHEN 'can_update' THEN a.can_update
              WHEN 'can_delete' THEN a.can_delete
              WHEN 'can_change_access' THEN a.can_change_access
            END = '1'
        AND (a.zone IS NULL OR a.zone = SUBSTRING(@user_ip, 1, LEN(a.zone)))
        AND (',' + @identity_list + ',' LIKE '%,' + a.related_id + ',%'
          OR (@created_by_id = @user_id AND a.related_id = (SELECT id FROM $IDENTITY$ WHERE name = 'Creator'))
          OR (',' + @identity_list + ',' LIKE '%,' + @owned_by_id + ',%' AND a.related_id = (SELECT id FROM $IDENTITY$ WHERE name = 'Owner'))
          OR (',' + @identity_list + ',' LIKE '%,' + @managed_by_id + ',%' AND a.related_id = (SELECT id FROM $IDENTITY$ WHERE name = 'Manager')))
    ) THEN 1 ELSE 0 END
  )
END
