-- sp_AccGroups (company database): the Account Groups screen.
--   GET_ALL       every group with all its columns.
--   SAVE_GROUP    inserts or updates the group Gid; answers Status ('SUCCESS' or 'ERROR') and Message.
--                 Refused: empty code or name, a name another group has, an unknown parent, the group
--                 as its own parent or under one of its own sub-groups, a parent that allows no
--                 sub-groups.
--   DELETE_GROUP  deletes the group Gid; answers Status / Message. Refused: a system group, a group
--                 with sub-groups or with ledgers.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_AccGroups(IN p_data LONGTEXT)
BEGIN
    DECLARE v_op VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OpMode'), '')));
    DECLARE v_gid VARCHAR(20) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.Gid'), '')));
    DECLARE v_gname VARCHAR(100) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.Gname'), ''));
    DECLARE v_parent VARCHAR(20) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.ParentId'), '')));
    DECLARE v_msg VARCHAR(500) DEFAULT '';

    IF v_op = 'GET_ALL' THEN
        SELECT Gid, Gname, ParentId, Category, Nature, AffectProfit, AllowSubGroups, IsSystemGroup, Description,
               SortOrder, IsActive
        FROM tbl_Acc_Groups
        ORDER BY SortOrder, Gid;

    ELSEIF v_op = 'SAVE_GROUP' THEN
        IF v_gid = '' THEN
            SET v_msg = 'Please enter a valid Group ID.';
        ELSEIF v_gname = '' THEN
            SET v_msg = 'Please enter a Group Name.';
        ELSEIF EXISTS (SELECT 1 FROM tbl_Acc_Groups WHERE Gname = v_gname AND Gid <> v_gid) THEN
            SET v_msg = CONCAT('Group name ''', v_gname, ''' is already used by another group.');
        ELSEIF v_parent <> '' AND v_parent = v_gid THEN
            SET v_msg = 'A group cannot be its own parent.';
        ELSEIF v_parent <> '' AND NOT EXISTS (SELECT 1 FROM tbl_Acc_Groups WHERE Gid = v_parent) THEN
            SET v_msg = CONCAT('Parent group ''', v_parent, ''' does not exist.');
        ELSEIF v_parent <> '' AND EXISTS (SELECT 1 FROM tbl_Acc_Groups WHERE Gid = v_parent AND AllowSubGroups = 0) THEN
            SET v_msg = CONCAT('Parent group ''', v_parent, ''' does not allow sub-groups.');
        ELSEIF v_parent <> '' AND v_parent IN (
                WITH RECURSIVE sub AS (
                    SELECT Gid FROM tbl_Acc_Groups WHERE ParentId = v_gid
                    UNION
                    SELECT g.Gid FROM tbl_Acc_Groups g JOIN sub ON g.ParentId = sub.Gid
                )
                SELECT Gid FROM sub) THEN
            SET v_msg = CONCAT('Group ''', v_parent, ''' is a sub-group of ''', v_gid, ''' and cannot be its parent.');
        END IF;

        IF v_msg <> '' THEN
            SELECT 'ERROR' AS Status, v_msg AS Message;
        ELSE
            INSERT INTO tbl_Acc_Groups
                (Gid, Gname, ParentId, Category, Nature, AffectProfit, AllowSubGroups, IsSystemGroup, Description,
                 SortOrder, IsActive)
            VALUES
                (v_gid, v_gname, v_parent,
                 UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.Category'), 'ASSET'))),
                 UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.Nature'), 'DEBIT'))),
                 IF(IFNULL(JSON_VALUE(p_data, '$.AffectProfit'), '0') IN ('1', 'true'), 1, 0),
                 IF(IFNULL(JSON_VALUE(p_data, '$.AllowSubGroups'), '1') IN ('1', 'true'), 1, 0),
                 IF(IFNULL(JSON_VALUE(p_data, '$.IsSystemGroup'), '0') IN ('1', 'true'), 1, 0),
                 TRIM(IFNULL(JSON_VALUE(p_data, '$.Description'), '')),
                 IFNULL(JSON_VALUE(p_data, '$.SortOrder'), 0),
                 IF(IFNULL(JSON_VALUE(p_data, '$.IsActive'), '1') IN ('1', 'true'), 1, 0))
            ON DUPLICATE KEY UPDATE
                Gname = VALUES(Gname), ParentId = VALUES(ParentId), Category = VALUES(Category), Nature = VALUES(Nature),
                AffectProfit = VALUES(AffectProfit), AllowSubGroups = VALUES(AllowSubGroups),
                IsSystemGroup = VALUES(IsSystemGroup), Description = VALUES(Description), SortOrder = VALUES(SortOrder),
                IsActive = VALUES(IsActive);
            SELECT 'SUCCESS' AS Status, 'Account Group details saved successfully!' AS Message;
        END IF;

    ELSEIF v_op = 'DELETE_GROUP' THEN
        IF NOT EXISTS (SELECT 1 FROM tbl_Acc_Groups WHERE Gid = v_gid) THEN
            SET v_msg = CONCAT('Account group ''', v_gid, ''' does not exist.');
        ELSEIF EXISTS (SELECT 1 FROM tbl_Acc_Groups WHERE Gid = v_gid AND IsSystemGroup = 1) THEN
            SET v_msg = CONCAT('Account group ''', v_gid, ''' is a system group and cannot be deleted.');
        ELSEIF EXISTS (SELECT 1 FROM tbl_Acc_Groups WHERE ParentId = v_gid) THEN
            SET v_msg = CONCAT('Account group ''', v_gid, ''' has sub-groups; delete or move them first.');
        ELSEIF EXISTS (SELECT 1 FROM tbl_Acc_Ledgers WHERE Gid = v_gid) THEN
            SET v_msg = CONCAT('Account group ''', v_gid, ''' has ledgers under it and cannot be deleted.');
        END IF;

        IF v_msg <> '' THEN
            SELECT 'ERROR' AS Status, v_msg AS Message;
        ELSE
            DELETE FROM tbl_Acc_Groups WHERE Gid = v_gid;
            SELECT 'SUCCESS' AS Status, 'Account Group deleted successfully.' AS Message;
        END IF;

    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_AccGroups: unknown OpMode';
    END IF;
END$$
DELIMITER ;
