-- Stand-in for the stored procedures of the server that 001_root reaches (the real ones are not
-- part of the project): `00`.get_data(IN data_in JSON, OUT data_out JSON), which reads the Data_In
-- that 001 serialises (Operation_Type as the numbers in Enums.vb), and get_data_in_json (in `00`
-- and in the company database), which User_Connection.Get_Single_JSON calls.
-- get_data does Login (1 and 201), ReadData (2), Insert (5), Update (6) and Delete (7); any other
-- operation answers Success false naming it. Filter, Order and Limit are SQL text, as 001 sends them.
-- `00_x`.companies is the stand-in's own list of companies that Login joins to user_connection; each
-- connection's Server_Address is this machine's host name (@@hostname), not a loopback address,
-- which 001 would send to its local (DPAPI) route.

CREATE TABLE `00_x`.companies (id INT AUTO_INCREMENT PRIMARY KEY, company_id VARCHAR(64) UNIQUE,
  short_name VARCHAR(200), `database` VARCHAR(64));

DELIMITER $$

-- The rows of one table as a JSON array of objects, one key per column.
CREATE PROCEDURE `00`.read_table_json(IN db TEXT, IN tbl TEXT, IN filter TEXT, IN ord TEXT, IN lim TEXT, OUT rows_json LONGTEXT)
BEGIN
  DECLARE cols TEXT;
  SET SESSION group_concat_max_len = 1073741824;
  SELECT GROUP_CONCAT(QUOTE(column_name), ', `', REPLACE(column_name, '`', '``'), '`' ORDER BY ordinal_position)
    INTO cols FROM information_schema.columns WHERE table_schema = db AND table_name = tbl;
  IF cols IS NULL THEN
    SET @message = CONCAT('Table ''', db, '.', tbl, ''' doesn''t exist');
    SIGNAL SQLSTATE '42S02' SET MESSAGE_TEXT = @message, MYSQL_ERRNO = 1146;
  END IF;
  SET @rows_json = NULL;
  SET @sql = CONCAT('SELECT JSON_ARRAYAGG(JSON_OBJECT(', cols, ')', IF(COALESCE(ord, '') = '', '', CONCAT(' ORDER BY ', ord)),
    ') INTO @rows_json FROM (SELECT * FROM `', REPLACE(db, '`', '``'), '`.`', REPLACE(tbl, '`', '``'), '`',
    IF(COALESCE(filter, '') = '', '', CONCAT(' WHERE ', filter)),
    IF(COALESCE(ord, '') = '', '', CONCAT(' ORDER BY ', ord)),
    IF(COALESCE(lim, '') = '', '', CONCAT(' LIMIT ', lim)), ') t');
  PREPARE statement FROM @sql;
  EXECUTE statement;
  DEALLOCATE PREPARE statement;
  SET rows_json = COALESCE(@rows_json, '[]');
END$$

-- `col` = 'value', ... from a list of {Column, Value} pairs.
CREATE FUNCTION `00`.pairs_sql(pairs JSON, joiner TEXT) RETURNS TEXT
BEGIN
  DECLARE i INT DEFAULT 0;
  DECLARE result TEXT DEFAULT '';
  WHILE i < JSON_LENGTH(pairs) DO
    SET result = CONCAT(result, IF(i > 0, joiner, ''), '`', REPLACE(JSON_VALUE(pairs, CONCAT('$[', i, '].Column')), '`', '``'),
      '` = ', QUOTE(JSON_VALUE(pairs, CONCAT('$[', i, '].Value'))));
    SET i = i + 1;
  END WHILE;
  RETURN result;
END$$

CREATE PROCEDURE `00`.get_data(IN data_in JSON, OUT data_out JSON)
main: BEGIN
  DECLARE op INT DEFAULT JSON_VALUE(data_in, '$.Operation_Type');
  DECLARE signed_in INT;
  DECLARE i INT DEFAULT 0;
  DECLARE db, tbl, filter, ord, lim, target TEXT;
  DECLARE rows_json, tables_data LONGTEXT;
  SELECT id INTO signed_in FROM `00_x`.users
    WHERE `user` = JSON_VALUE(data_in, '$.Username') AND passw = SHA2(JSON_VALUE(data_in, '$.Password'), 256) LIMIT 1;
  IF signed_in IS NULL THEN
    SET data_out = JSON_OBJECT('Success', FALSE, 'Message', 'Wrong username or password');
    LEAVE main;
  END IF;

  IF op IN (1, 201) THEN
    SET data_out = JSON_OBJECT('Success', TRUE, 'Message', '', 'User', JSON_EXTRACT((
      SELECT JSON_OBJECT('ID', u.id, 'Name', u.name, 'Surname', u.surname, 'PID', u.pid, 'Phone', u.phone,
        'EMail', u.email, 'warehouse_id', u.warehouse_id, 'language_id', u.language_id, 'Confirmed', u.confirmed = 1,
        'Connections', JSON_EXTRACT(COALESCE((
          SELECT JSON_ARRAYAGG(JSON_OBJECT('ID', uc.id, 'User_ID', uc.user_id, 'Company_ID', uc.company_id,
            'Role', uc.role, 'warehouse_id', uc.warehouse_id, 'User_OK', uc.user_ok, 'Company_OK', uc.company_ok,
            'Short_Name', c.short_name, 'Database', c.`database`, 'Server_Address', @@hostname))
          FROM `00_x`.user_connection uc JOIN `00_x`.companies c ON c.company_id = uc.company_id
          WHERE uc.user_id = u.id AND COALESCE(uc.user_ok, 1) = 1 AND COALESCE(uc.company_ok, 1) = 1), '[]'), '$'))
      FROM `00_x`.users u WHERE u.id = signed_in), '$'));
  ELSEIF op = 2 THEN
    SET tables_data = '[]';
    WHILE i < COALESCE(JSON_LENGTH(data_in, '$.Tables_To_Read'), 0) DO
      SET target = CONCAT('$.Tables_To_Read[', i, ']');
      SET db = JSON_VALUE(data_in, CONCAT(target, '.Database_Name')), tbl = JSON_VALUE(data_in, CONCAT(target, '.Table_Name')),
          filter = JSON_VALUE(data_in, CONCAT(target, '.Filter')), ord = JSON_VALUE(data_in, CONCAT(target, '.Order')),
          lim = JSON_VALUE(data_in, CONCAT(target, '.Limit'));
      CALL `00`.read_table_json(db, tbl, filter, ord, lim, rows_json);
      SET tables_data = JSON_ARRAY_APPEND(tables_data, '$', JSON_OBJECT('Database_Name', db, 'Table_Name', tbl,
        'Filter', filter, 'Order', ord, 'Limit', lim, 'Data', JSON_EXTRACT(rows_json, '$')));
      SET i = i + 1;
    END WHILE;
    SET data_out = JSON_OBJECT('Success', TRUE, 'Message', '', 'tables_data', JSON_EXTRACT(tables_data, '$'));
  ELSEIF op = 5 THEN
    SET @sql = CONCAT('INSERT INTO `', REPLACE(JSON_VALUE(data_in, '$.Insert_Data.Database'), '`', '``'), '`.`',
      REPLACE(JSON_VALUE(data_in, '$.Insert_Data.Table'), '`', '``'), '` SET ', `00`.pairs_sql(JSON_EXTRACT(data_in, '$.Insert_Data.List'), ', '));
    PREPARE statement FROM @sql;
    EXECUTE statement;
    DEALLOCATE PREPARE statement;
    SET data_out = JSON_OBJECT('Success', TRUE, 'Message', '', 'Last_Insert_ID', LAST_INSERT_ID());
  ELSEIF op IN (6, 7) THEN
    SET target = IF(op = 6, '$.Update_Data', '$.Delete_Data');
    SET filter = IF(JSON_VALUE(data_in, CONCAT(target, '.ID')) IS NOT NULL,
      CONCAT('id = ', QUOTE(JSON_VALUE(data_in, CONCAT(target, '.ID')))),
      CONCAT('uid = ', QUOTE(JSON_VALUE(data_in, CONCAT(target, '.UID')))));
    SET db = REPLACE(JSON_VALUE(data_in, CONCAT(target, '.Database')), '`', '``'), rows_json = 0;
    WHILE i < COALESCE(JSON_LENGTH(data_in, CONCAT(target, '.Tables')), 0) DO
      SET tbl = REPLACE(JSON_VALUE(data_in, CONCAT(target, '.Tables[', i, ']')), '`', '``');
      SET @sql = IF(op = 6,
        CONCAT('UPDATE `', db, '`.`', tbl, '` SET ', `00`.pairs_sql(JSON_EXTRACT(data_in, '$.Update_Data.Columns'), ', '), ' WHERE ', filter),
        CONCAT('DELETE FROM `', db, '`.`', tbl, '` WHERE ', filter));
      PREPARE statement FROM @sql;
      EXECUTE statement;
      SET rows_json = rows_json + ROW_COUNT();
      DEALLOCATE PREPARE statement;
      SET i = i + 1;
    END WHILE;
    SET data_out = JSON_OBJECT('Success', TRUE, 'Message', CONCAT(rows_json, ' rows'));
  ELSE
    SET data_out = JSON_OBJECT('Success', FALSE, 'Message', CONCAT('Operation_Type ', COALESCE(op, 'NULL'), ' is not handled by this server'));
  END IF;
END$$

CREATE PROCEDURE `00`.get_data_in_json(IN p_database_name TEXT, IN p_table_name TEXT, IN p_filter_condition TEXT,
  IN p_order_condition TEXT, IN p_limit_condition TEXT, OUT json_data JSON)
BEGIN
  CALL `00`.read_table_json(p_database_name, p_table_name, p_filter_condition, p_order_condition, p_limit_condition, json_data);
END$$

CREATE PROCEDURE `company_1`.get_data_in_json(IN p_database_name TEXT, IN p_table_name TEXT, IN p_filter_condition TEXT,
  IN p_order_condition TEXT, IN p_limit_condition TEXT, OUT json_data JSON)
BEGIN
  CALL `00`.read_table_json(p_database_name, p_table_name, p_filter_condition, p_order_condition, p_limit_condition, json_data);
END$$

DELIMITER ;
