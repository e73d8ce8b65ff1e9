-- The databases and tables that 001_root's SQL and its get_data requests read and write, with the
-- columns the code names (plainest form; no rows). Tables whose names callers build (prefixed,
-- per year such as tickets_YY_MM, avto_nalozi_YYYY, log_main_YYYY, bank_statements_YYYY, or passed
-- in, such as the DocumentXs tables) are left out; the code creates avto_nalozi_YYYY itself.
-- The server runs with lower_case_table_names=1, so `Markici` and `markici` are one table.

CREATE DATABASE IF NOT EXISTS `00`;
CREATE DATABASE IF NOT EXISTS `00_x`;
CREATE DATABASE IF NOT EXISTS `xnet_00_x`;
CREATE DATABASE IF NOT EXISTS `main_base`;
CREATE DATABASE IF NOT EXISTS `01_tranet`;
CREATE DATABASE IF NOT EXISTS `company_1`;

-- 00_x: users and their connections to companies (Zallavex_Module's local snapshot, Login)
CREATE TABLE `00_x`.users (id INT AUTO_INCREMENT PRIMARY KEY, name VARCHAR(100), surname VARCHAR(100),
  `user` VARCHAR(100) UNIQUE, passw TEXT, pid VARCHAR(20), phone VARCHAR(50), email VARCHAR(100),
  language_id INT, confirmed TINYINT, warehouse_id INT);
CREATE TABLE `00_x`.user_connection (id INT AUTO_INCREMENT PRIMARY KEY, user_id INT, company_id VARCHAR(64),
  user_ok TINYINT, company_ok TINYINT, role INT, warehouse_id INT, gross_sallary DECIMAL(18,2),
  hourly_sallary DECIMAL(18,2), working_hours DECIMAL(18,2), municipality_code VARCHAR(20),
  bank_account_number VARCHAR(50), position VARCHAR(100), start_date DATE);
CREATE TABLE `00_x`.my_settings (id INT AUTO_INCREMENT PRIMARY KEY, section VARCHAR(50), key0 VARCHAR(190),
  value TEXT, UNIQUE (section, key0));
CREATE TABLE `00_x`.incomings (id INT AUTO_INCREMENT PRIMARY KEY);
CREATE TABLE `00_x`.incoming_items (id INT AUTO_INCREMENT PRIMARY KEY);

-- xnet_00_x and main_base: users and connections written by users.vb and HumanResourcesWindow
CREATE TABLE `xnet_00_x`.users (id INT AUTO_INCREMENT PRIMARY KEY, name VARCHAR(100), surname VARCHAR(100),
  pid VARCHAR(20), address VARCHAR(200), city VARCHAR(100), country VARCHAR(100), phone VARCHAR(50),
  email VARCHAR(100), birthday DATE, language_id INT);
CREATE TABLE `xnet_00_x`.user_connection (id INT AUTO_INCREMENT PRIMARY KEY, user_id INT, company_id VARCHAR(64),
  user_ok TINYINT, company_ok TINYINT, role INT, gross_sallary DECIMAL(18,2), hourly_sallary DECIMAL(18,2),
  working_hours DECIMAL(18,2));
CREATE TABLE `main_base`.users (id INT AUTO_INCREMENT PRIMARY KEY, name VARCHAR(100), surname VARCHAR(100),
  pid VARCHAR(20), phone VARCHAR(50));
CREATE TABLE `main_base`.user_connection LIKE `00_x`.user_connection;
-- the payroll columns SalaryWindow edits
ALTER TABLE `main_base`.user_connection ADD (zadolzitelno_pio DECIMAL(18,2), dopolnitelno_pio DECIMAL(18,2),
  zadolzitelno_fzo DECIMAL(18,2), dopolnitelno_fzo DECIMAL(18,2), zadolzitelno_povreda DECIMAL(18,2),
  dopolnitelno_povreda DECIMAL(18,2), zadolzitelno_vrabotuvanje DECIMAL(18,2), dopolnitelno_vrabotuvanje DECIMAL(18,2),
  zadolzitelno_beneficiran DECIMAL(18,2), dopolnitelno_beneficiran DECIMAL(18,2), personalen_danok DECIMAL(18,2),
  neto_iznos DECIMAL(18,2), efektivno_neto_iznos DECIMAL(18,2));
CREATE TABLE `01_tranet`.countries (id INT AUTO_INCREMENT PRIMARY KEY);

-- company_1: one company's database (Company, its data classes, POS, transport, hotels, accounting)
USE `company_1`;
CREATE TABLE my_settings LIKE `00_x`.my_settings;
CREATE TABLE articles (id INT AUTO_INCREMENT PRIMARY KEY, code VARCHAR(50), supplier_code VARCHAR(50),
  name VARCHAR(200), barcode VARCHAR(50), unit VARCHAR(20), price_in DECIMAL(18,4), price_out DECIMAL(18,4),
  tax_in DECIMAL(9,2), tax_out DECIMAL(9,2), peaces_in_packet DECIMAL(18,4), dimension_w DECIMAL(18,4),
  dimension_x DECIMAL(18,4), dimension_y DECIMAL(18,4), dimension_z DECIMAL(18,4), group_id INT,
  is_home_made TINYINT, is_service TINYINT, is_repro TINYINT DEFAULT 0, is_kitchen TINYINT, is_decimal_quantity TINYINT,
  is_public TINYINT, supplier_id INT, producer_company VARCHAR(200),
  producer_address VARCHAR(200), producer_country VARCHAR(100), importer_company VARCHAR(200),
  importer_address VARCHAR(200), composition TEXT, min_quantity DECIMAL(18,4), out_hits INT DEFAULT 0);
CREATE TABLE article_variations (id INT AUTO_INCREMENT PRIMARY KEY, article_id INT);
CREATE TABLE articles_groups (id INT AUTO_INCREMENT PRIMARY KEY, name VARCHAR(200));
CREATE TABLE articles_packets (id INT AUTO_INCREMENT PRIMARY KEY, name VARCHAR(200), price DECIMAL(18,4),
  normal_price DECIMAL(18,4));
CREATE TABLE articles_packet_items (id INT AUTO_INCREMENT PRIMARY KEY, packetID INT, article_id INT,
  quantity DECIMAL(18,4));
CREATE TABLE article_lot_settings (id INT AUTO_INCREMENT PRIMARY KEY, article_id INT UNIQUE, lot_enabled TINYINT);
CREATE TABLE lot_user_roles (id INT AUTO_INCREMENT PRIMARY KEY, user_connection_id INT, user_id INT,
  lot_role INT, assigned_by_connection_id INT, updated_at DATETIME DEFAULT CURRENT_TIMESTAMP,
  UNIQUE (user_connection_id, lot_role));
CREATE TABLE bank_accounts (id INT AUTO_INCREMENT PRIMARY KEY, bank VARCHAR(200), account VARCHAR(50),
  iban VARCHAR(50), swift VARCHAR(20), is_foreign TINYINT, note TEXT);
CREATE TABLE cash_register (id INT AUTO_INCREMENT PRIMARY KEY, number INT, client_id INT,
  incoming DECIMAL(18,2), outgoing DECIMAL(18,2), user_id INT, date DATE, uid INT, note TEXT,
  pc_name VARCHAR(100), foreign_currency_id INT, foreign_currency_rate DECIMAL(18,6));
CREATE TABLE clients (id INT AUTO_INCREMENT PRIMARY KEY, short_name VARCHAR(200), whole_name VARCHAR(300),
  person_name VARCHAR(100), person_surname VARCHAR(100), is_company TINYINT, address VARCHAR(200),
  number VARCHAR(20), city VARCHAR(100), country VARCHAR(100), phone VARCHAR(50), email VARCHAR(100),
  tax_number VARCHAR(50));
CREATE TABLE client_bank_accounts (id INT AUTO_INCREMENT PRIMARY KEY, client_id INT, account VARCHAR(50));
CREATE TABLE client_subjects (id INT AUTO_INCREMENT PRIMARY KEY, client_id INT, type INT,
  argument_01 TEXT, argument_02 TEXT, argument_03 TEXT, argument_04 TEXT, argument_05 TEXT,
  argument_06 TEXT, argument_07 TEXT, argument_08 TEXT, argument_09 TEXT, argument_10 TEXT,
  argument_11 TEXT, argument_12 TEXT, argument_13 TEXT, argument_14 TEXT, argument_15 TEXT);
CREATE TABLE buyer_contracts (id INT AUTO_INCREMENT PRIMARY KEY, client_id INT, number VARCHAR(50),
  from_date DATE, to_date DATE);
CREATE TABLE last_5 (id VARCHAR(50) PRIMARY KEY);
CREATE TABLE foreign_currencies (id INT AUTO_INCREMENT PRIMARY KEY, name VARCHAR(20), description VARCHAR(200),
  rate DECIMAL(18,6));
CREATE TABLE fixed_assets (id INT AUTO_INCREMENT PRIMARY KEY, name VARCHAR(200), price_in_with_tax DECIMAL(18,2),
  tax_in_percent DECIMAL(9,2), in_document_number VARCHAR(50), from_date DATE, from_document_number VARCHAR(50),
  annual_depreciation DECIMAL(9,2), description TEXT, status INT);
CREATE TABLE account_x_plan (id INT AUTO_INCREMENT PRIMARY KEY, type INT, number VARCHAR(20), sub INT,
  name VARCHAR(300), description TEXT);
CREATE TABLE accountent_x_plan (id INT AUTO_INCREMENT PRIMARY KEY, plan INT, number VARCHAR(20), sub_type INT,
  name VARCHAR(300), description TEXT);
CREATE TABLE accountant_schemas (id INT AUTO_INCREMENT PRIMARY KEY, in_01 TEXT, in_02 TEXT, in_03 TEXT, in_04 TEXT,
  in_05 TEXT, in_06 TEXT, in_07 TEXT, in_08 TEXT, in_09 TEXT, in_10 TEXT, out_01 TEXT, out_02 TEXT, out_03 TEXT,
  out_04 TEXT, out_05 TEXT, out_06 TEXT, out_07 TEXT, out_08 TEXT, out_09 TEXT, out_10 TEXT);
CREATE TABLE connections (id INT AUTO_INCREMENT PRIMARY KEY, title VARCHAR(200));
CREATE TABLE warrants (id INT AUTO_INCREMENT PRIMARY KEY, uid INT, number INT, warrant_date DATE);
CREATE TABLE warrant_items (id INT AUTO_INCREMENT PRIMARY KEY, uid INT, number INT, warrant_number INT,
  warrant_date DATE, group_number INT, sub_group_number VARCHAR(20), sub_account_type INT, Sub_Account_ID INT,
  year INT, account_x VARCHAR(20), document_number VARCHAR(50), document_description TEXT, document_date DATE,
  incoming DECIMAL(18,2), outgoing DECIMAL(18,2), note TEXT, user_id INT);
CREATE TABLE warrant_groups (id INT AUTO_INCREMENT PRIMARY KEY);
CREATE TABLE warrant_sub_groups (id INT AUTO_INCREMENT PRIMARY KEY);
CREATE TABLE log_documents (id INT AUTO_INCREMENT PRIMARY KEY, document_id INT, document_uid INT,
  document_number INT, source_table VARCHAR(100), user_id INT, operation VARCHAR(100), old_value TEXT,
  new_value TEXT, value TEXT, pc_name VARCHAR(100));
CREATE TABLE markici (id INT AUTO_INCREMENT PRIMARY KEY, name VARCHAR(200), amount DECIMAL(18,2), user_id INT,
  systime DATETIME DEFAULT CURRENT_TIMESTAMP);
CREATE TABLE waiters (id INT AUTO_INCREMENT PRIMARY KEY, name VARCHAR(100), surname VARCHAR(100),
  phone VARCHAR(50), `user` VARCHAR(100), passw TEXT);
CREATE TABLE `tables` (id INT AUTO_INCREMENT PRIMARY KEY, number INT, area_ID INT, location_x INT,
  location_y INT, dimension_x INT, dimension_y INT, color_r INT, color_g INT, color_b INT, note TEXT,
  status VARCHAR(50));
CREATE TABLE table_areas (id INT AUTO_INCREMENT PRIMARY KEY);
CREATE TABLE on_tables (id INT AUTO_INCREMENT PRIMARY KEY, table_number INT, waiter_id INT);
CREATE TABLE after_print_table (id INT AUTO_INCREMENT PRIMARY KEY);
CREATE TABLE financial_expense_groups (id INT AUTO_INCREMENT PRIMARY KEY, name VARCHAR(200), sub_type INT);
-- both column sets the code writes: SyneNo.VnesiPriliv's and the English one
CREATE TABLE financial_expenses (id INT AUTO_INCREMENT PRIMARY KEY, systime DATETIME DEFAULT CURRENT_TIMESTAMP,
  waiter_id INT, waiter_dsp VARCHAR(200), group_id INT, sub_type INT, sub_type_dsp VARCHAR(200), sub_id INT,
  incoming DECIMAL(18,2), outgoing DECIMAL(18,2), have_document TINYINT, note TEXT, user_id INT,
  user_dsp VARCHAR(200));
CREATE TABLE campaign_time_range (id INT AUTO_INCREMENT PRIMARY KEY, name VARCHAR(200), start_date DATETIME,
  end_date DATETIME);
CREATE TABLE hotels (id INT AUTO_INCREMENT PRIMARY KEY, name VARCHAR(200), address VARCHAR(200),
  number VARCHAR(20), city VARCHAR(100));
CREATE TABLE hotel_rooms (id INT AUTO_INCREMENT PRIMARY KEY, hotelID INT, number VARCHAR(20), persons INT,
  cost DECIMAL(18,2), note TEXT);
CREATE TABLE hotel_reservations (id INT AUTO_INCREMENT PRIMARY KEY, passengerID INT, roomID INT,
  start_date DATE, end_date DATE, persons INT, cost DECIMAL(18,2), sale_point INT);
CREATE TABLE users (id INT AUTO_INCREMENT PRIMARY KEY, type VARCHAR(20), name VARCHAR(100),
  surname VARCHAR(100), pid VARCHAR(20), address VARCHAR(200), city VARCHAR(100), phone VARCHAR(50),
  email VARCHAR(100), `user` VARCHAR(100), passw TEXT);
CREATE TABLE buses (id INT AUTO_INCREMENT PRIMARY KEY, transporter_id INT, brand_id INT, model_id INT,
  plate_number VARCHAR(20), seats INT, door_position INT, door_need_rows INT);
CREATE TABLE bus_schemes (id INT AUTO_INCREMENT PRIMARY KEY, owner_id INT, name VARCHAR(200), seats TEXT);
CREATE TABLE relations (id INT AUTO_INCREMENT PRIMARY KEY);
CREATE TABLE stations (id INT AUTO_INCREMENT PRIMARY KEY, ordinal_number INT, is_start_point TINYINT,
  is_end_point TINYINT, is_mc TINYINT);
CREATE TABLE all_stations (id INT AUTO_INCREMENT PRIMARY KEY);
CREATE TABLE prices (id VARCHAR(50) PRIMARY KEY, transporter INT, price DECIMAL(18,2));
CREATE TABLE residents (id INT AUTO_INCREMENT PRIMARY KEY, name VARCHAR(100), surname VARCHAR(100),
  pid VARCHAR(20), house_number VARCHAR(20), phone VARCHAR(50), object_id INT, archived TINYINT);
CREATE TABLE managed_objects (id INT AUTO_INCREMENT PRIMARY KEY, name VARCHAR(200), address VARCHAR(200),
  number VARCHAR(20), city VARCHAR(100), country VARCHAR(100));
CREATE TABLE managed_object_payments (id INT AUTO_INCREMENT PRIMARY KEY, date DATE);
CREATE TABLE common_invoice_items (id INT AUTO_INCREMENT PRIMARY KEY, name VARCHAR(200), price DECIMAL(18,2),
  tax DECIMAL(9,2), archived TINYINT DEFAULT 0);
CREATE TABLE common_invoice_items_map (id INT AUTO_INCREMENT PRIMARY KEY, object_id INT, item_id INT,
  price DECIMAL(18,2), account VARCHAR(50));
