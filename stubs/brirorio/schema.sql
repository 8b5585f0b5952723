-- Stand-in for the BriroRio server: the tables callers read, the app account and the get_data
-- procedure, on MariaDB. Safe to load again: nothing that exists is dropped.
CREATE DATABASE IF NOT EXISTS `01` CHARACTER SET utf8mb4;
CREATE DATABASE IF NOT EXISTS `01_x` CHARACTER SET utf8mb4;

CREATE TABLE IF NOT EXISTS `01_x`.users (
    id INT AUTO_INCREMENT PRIMARY KEY,
    username VARCHAR(100) NOT NULL UNIQUE,
    password VARCHAR(255) NOT NULL,
    name VARCHAR(100) NULL,
    surname VARCHAR(100) NULL
) CHARACTER SET utf8mb4;

CREATE TABLE IF NOT EXISTS `01_x`.user_connection (
    id INT AUTO_INCREMENT PRIMARY KEY,
    user_id INT NOT NULL,
    company_id VARCHAR(64) NOT NULL,
    role INT NOT NULL DEFAULT 1,
    user_ok TINYINT NOT NULL DEFAULT 0,
    company_ok TINYINT NOT NULL DEFAULT 0
) CHARACTER SET utf8mb4;

CREATE TABLE IF NOT EXISTS `01_x`.companies (
    id INT AUTO_INCREMENT PRIMARY KEY,
    guid VARCHAR(64) NOT NULL,
    short_name VARCHAR(200) NULL,
    name VARCHAR(200) NULL,
    auto_accept TINYINT NOT NULL DEFAULT 0
) CHARACTER SET utf8mb4;

CREATE TABLE IF NOT EXISTS `01_x`.company_point_accounts (
    company_id INT PRIMARY KEY,
    balance DECIMAL(12, 2) NOT NULL DEFAULT 0
) CHARACTER SET utf8mb4;

CREATE TABLE IF NOT EXISTS `01_x`.brirorio_orders (
    id INT AUTO_INCREMENT PRIMARY KEY,
    company_id INT NOT NULL,
    user_id INT NULL,
    status VARCHAR(20) NOT NULL DEFAULT 'new',
    address VARCHAR(300) NULL,
    phone VARCHAR(50) NULL,
    note VARCHAR(500) NULL,
    total DECIMAL(12, 2) NULL,
    systime DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    rejection_reason VARCHAR(500) NULL,
    is_auto_accepted TINYINT NULL
) CHARACTER SET utf8mb4;

CREATE TABLE IF NOT EXISTS `01_x`.cart (
    id INT AUTO_INCREMENT PRIMARY KEY,
    client_id INT NOT NULL,
    order_id INT NULL,
    `database` VARCHAR(64) NULL,
    article_id INT NULL,
    article_name VARCHAR(200) NULL,
    unit_price DECIMAL(12, 2) NULL,
    quantity DECIMAL(12, 3) NOT NULL DEFAULT 1,
    note VARCHAR(500) NULL
) CHARACTER SET utf8mb4;

CREATE TABLE IF NOT EXISTS `01_x`.brirorio_articles (
    id INT AUTO_INCREMENT PRIMARY KEY,
    base VARCHAR(64) NOT NULL,
    article_id INT NOT NULL,
    name VARCHAR(200) NULL,
    price_out DECIMAL(12, 2) NULL
) CHARACTER SET utf8mb4;

-- The account the apps connect with (MySqlLoginSettings).
CREATE USER IF NOT EXISTS 'brirorio'@'localhost' IDENTIFIED BY 'brirorio';
CREATE USER IF NOT EXISTS 'brirorio'@'%' IDENTIFIED BY 'brirorio';
GRANT ALL PRIVILEGES ON `01`.* TO 'brirorio'@'localhost', 'brirorio'@'%';
GRANT ALL PRIVILEGES ON `01_x`.* TO 'brirorio'@'localhost', 'brirorio'@'%';

DELIMITER //

-- Requests: {Username, Password, Operation_Type, Tables_To_Read | Update_Data} from the notifier,
-- {username, password, tip_baze, _get_data} from the service. Table and column names are checked
-- against information_schema; the filter and order text is used as the caller sends it; every
-- value the procedure puts into SQL goes in as a parameter.
CREATE OR REPLACE PROCEDURE `01`.get_data(IN data_in JSON, OUT data_out JSON)
main: BEGIN
    DECLARE v_user_id INT;
    DECLARE v_name, v_surname, v_username VARCHAR(100);
    DECLARE v_requests LONGTEXT;
    DECLARE v_path VARCHAR(40);
    DECLARE v_database, v_table, v_column VARCHAR(64);
    DECLARE v_columns, v_filter, v_order, v_select TEXT;
    DECLARE v_sql LONGTEXT;
    DECLARE v_result LONGTEXT DEFAULT '';
    DECLARE v_count, v_index, v_known INT DEFAULT 0;
    DECLARE EXIT HANDLER FOR SQLEXCEPTION
    BEGIN
        GET DIAGNOSTICS CONDITION 1 @brirorio_error = MESSAGE_TEXT;
        ROLLBACK;
        SET data_out = JSON_OBJECT('success', FALSE, 'message', @brirorio_error);
    END;

    SET SESSION group_concat_max_len = 1073741824;
    SELECT id, name, surname, username INTO v_user_id, v_name, v_surname, v_username
      FROM `01_x`.users
     WHERE username = COALESCE(JSON_VALUE(data_in, '$.Username'), JSON_VALUE(data_in, '$.username'))
       AND BINARY password = BINARY COALESCE(JSON_VALUE(data_in, '$.Password'), JSON_VALUE(data_in, '$.password'))
     LIMIT 1;
    IF v_user_id IS NULL THEN
        SET data_out = JSON_OBJECT('success', FALSE, 'message', 'Wrong username or password.');
        LEAVE main;
    END IF;

    IF COALESCE(JSON_VALUE(data_in, '$.Operation_Type'), JSON_VALUE(data_in, '$.tip_baze')) = '4' THEN
        SET v_database = JSON_VALUE(data_in, '$.Update_Data.Database');
        SET v_table = JSON_VALUE(data_in, '$.Update_Data.Table');
        SET @brirorio_id = JSON_VALUE(data_in, '$.Update_Data.ID');
        SET v_count = COALESCE(JSON_LENGTH(data_in, '$.Update_Data.Columns'), 0);
        SELECT COUNT(*) INTO v_known FROM information_schema.COLUMNS
         WHERE TABLE_SCHEMA = v_database AND TABLE_NAME = v_table AND COLUMN_NAME = 'id';
        IF v_known = 0 OR v_count = 0 THEN
            SET data_out = JSON_OBJECT('success', FALSE, 'message', 'Unknown table or nothing to update.');
            LEAVE main;
        END IF;

        SET v_sql = CONCAT('SELECT COUNT(*) INTO @brirorio_found FROM `', v_database, '`.`', v_table, '` WHERE id = ?');
        PREPARE brirorio_statement FROM v_sql;
        EXECUTE brirorio_statement USING @brirorio_id;
        DEALLOCATE PREPARE brirorio_statement;
        IF @brirorio_found = 0 THEN
            SET data_out = JSON_OBJECT('success', FALSE, 'message', 'Row not found.');
            LEAVE main;
        END IF;

        START TRANSACTION;
        WHILE v_index < v_count DO
            SET v_path = CONCAT('$.Update_Data.Columns[', v_index, ']');
            SET v_column = JSON_VALUE(data_in, CONCAT(v_path, '.Column'));
            SET @brirorio_value = JSON_VALUE(data_in, CONCAT(v_path, '.Value'));
            SELECT COUNT(*) INTO v_known FROM information_schema.COLUMNS
             WHERE TABLE_SCHEMA = v_database AND TABLE_NAME = v_table AND COLUMN_NAME = v_column;
            IF v_known = 0 THEN
                ROLLBACK;
                SET data_out = JSON_OBJECT('success', FALSE, 'message', CONCAT('Unknown column ', v_column, '.'));
                LEAVE main;
            END IF;

            SET v_sql = CONCAT('UPDATE `', v_database, '`.`', v_table, '` SET `', v_column, '` = ? WHERE id = ?');
            PREPARE brirorio_statement FROM v_sql;
            EXECUTE brirorio_statement USING @brirorio_value, @brirorio_id;
            DEALLOCATE PREPARE brirorio_statement;
            SET v_index = v_index + 1;
        END WHILE;
        COMMIT;
        SET data_out = JSON_OBJECT('success', TRUE);
        LEAVE main;
    END IF;

    SET v_requests = COALESCE(JSON_QUERY(data_in, '$.Tables_To_Read'), JSON_QUERY(data_in, '$._get_data'));
    SET v_count = COALESCE(JSON_LENGTH(v_requests), 0);
    IF v_count = 0 THEN
        SET data_out = JSON_OBJECT('success', TRUE, 'user',
            JSON_OBJECT('id', v_user_id + 0, 'name', v_name, 'surname', v_surname, 'username', v_username));
        LEAVE main;
    END IF;

    WHILE v_index < v_count DO
        SET v_path = CONCAT('$[', v_index, ']');
        SET v_database = COALESCE(JSON_VALUE(v_requests, CONCAT(v_path, '.Database_Name')), JSON_VALUE(v_requests, CONCAT(v_path, '._deo_baze')));
        SET v_table = COALESCE(JSON_VALUE(v_requests, CONCAT(v_path, '.Table_Name')), JSON_VALUE(v_requests, CONCAT(v_path, '._tabela')));
        SET v_columns = JSON_VALUE(v_requests, CONCAT(v_path, '._columns'));
        SET v_filter = COALESCE(JSON_VALUE(v_requests, CONCAT(v_path, '.Filter')), JSON_VALUE(v_requests, CONCAT(v_path, '._filters')), '');
        SET v_order = COALESCE(JSON_VALUE(v_requests, CONCAT(v_path, '.Order')), JSON_VALUE(v_requests, CONCAT(v_path, '._order')), '');
        SET @brirorio_limit = CAST(COALESCE(JSON_VALUE(v_requests, CONCAT(v_path, '.Limit')), JSON_VALUE(v_requests, CONCAT(v_path, '._limit')), '1000000') AS UNSIGNED);

        -- Each row becomes a JSON object of the table's columns, or of those _columns names.
        SELECT GROUP_CONCAT(CONCAT(QUOTE(COLUMN_NAME), ', t.`', COLUMN_NAME, '`') ORDER BY ORDINAL_POSITION SEPARATOR ', ')
          INTO v_select
          FROM information_schema.COLUMNS
         WHERE TABLE_SCHEMA = v_database AND TABLE_NAME = v_table
           AND (v_columns IS NULL OR FIND_IN_SET(COLUMN_NAME, REPLACE(v_columns, ' ', '')) > 0);
        IF v_select IS NULL THEN
            SET data_out = JSON_OBJECT('success', FALSE, 'message', CONCAT('Unknown table ', COALESCE(v_database, ''), '.', COALESCE(v_table, ''), '.'));
            LEAVE main;
        END IF;

        SET v_sql = CONCAT(
            'SELECT JSON_ARRAYAGG(JSON_OBJECT(', v_select, ') ORDER BY t.brirorio_row) INTO @brirorio_rows FROM (',
            'SELECT s.*, ROW_NUMBER() OVER (', IF(v_order = '', '', CONCAT('ORDER BY ', v_order)), ') AS brirorio_row',
            ' FROM `', v_database, '`.`', v_table, '` s',
            IF(v_filter = '', '', CONCAT(' WHERE ', v_filter)),
            IF(v_order = '', '', CONCAT(' ORDER BY ', v_order)),
            ' LIMIT ?) t');
        PREPARE brirorio_statement FROM v_sql;
        EXECUTE brirorio_statement USING @brirorio_limit;
        DEALLOCATE PREPARE brirorio_statement;
        SET v_result = CONCAT(v_result, IF(v_index > 0, ',', ''), '{"Data":', COALESCE(@brirorio_rows, '[]'), '}');
        SET v_index = v_index + 1;
    END WHILE;

    SET data_out = CONCAT('{"success":true,"tables_data":[', v_result, ']}');
END //

DELIMITER ;
