-- The databases that DLL_Setting reads and writes, in their plainest working form.
DROP DATABASE IF EXISTS tcma;
DROP DATABASE IF EXISTS tcma_log;
CREATE DATABASE tcma CHARACTER SET utf8mb4;
CREATE DATABASE tcma_log CHARACTER SET utf8mb4;

USE tcma;

CREATE TABLE general_setting (
  genSet_name VARCHAR(100) NOT NULL PRIMARY KEY,
  genSet_val VARCHAR(500),
  genSet_desc VARCHAR(200),
  update_by VARCHAR(50),
  update_dt DATETIME
);

-- Session times are HH:mm text, the form the schedule screens build and compare.
CREATE TABLE schedule (
  schedule_id INT AUTO_INCREMENT PRIMARY KEY,
  schedule_start_time VARCHAR(5),
  schedule_end_time VARCHAR(5),
  schedule_period INT,
  schedule_am_start_time VARCHAR(5),
  schedule_am_end_time VARCHAR(5),
  schedule_am_duty INT,
  schedule_pm_start_time VARCHAR(5),
  schedule_pm_end_time VARCHAR(5),
  schedule_pm_duty INT,
  schedule_night_start_time VARCHAR(5),
  schedule_night_end_time VARCHAR(5),
  schedule_night_duty INT,
  schedule_status INT NOT NULL DEFAULT 1,
  create_by VARCHAR(50),
  create_dt DATETIME
);

CREATE TABLE key_setting (
  key_name VARCHAR(100) NOT NULL PRIMARY KEY,
  key_val VARCHAR(500),
  update_by VARCHAR(50),
  update_dt DATETIME
);

CREATE TABLE report_header (
  header_id INT AUTO_INCREMENT PRIMARY KEY,
  header_tc VARCHAR(200),
  header_sc VARCHAR(200),
  header_en VARCHAR(200)
);

CREATE TABLE herb (
  herb_id VARCHAR(20) NOT NULL PRIMARY KEY,
  herb_name_en VARCHAR(100),
  herb_name_tc VARCHAR(100),
  herb_stock DECIMAL(10,2) NOT NULL DEFAULT 0,
  herb_recovery DECIMAL(10,2) NOT NULL DEFAULT 0
);

CREATE TABLE location (
  location_id INT NOT NULL PRIMARY KEY,
  location_name VARCHAR(100),
  location_addr VARCHAR(200),
  location_contact_name VARCHAR(100),
  location_tel VARCHAR(30),
  location_ip_addr VARCHAR(50),
  location_status INT NOT NULL DEFAULT 1,
  update_by VARCHAR(50),
  update_dt DATETIME
);

CREATE TABLE room (
  room_id VARCHAR(20) NOT NULL PRIMARY KEY,
  room_name VARCHAR(100),
  location_id INT,
  create_by VARCHAR(50),
  create_dt DATETIME,
  update_by VARCHAR(50),
  update_dt DATETIME
);

CREATE TABLE staff (
  staff_id VARCHAR(20) NOT NULL PRIMARY KEY,
  staff_cmp_code VARCHAR(20),
  staff_name VARCHAR(100),
  staff_name_tc VARCHAR(100),
  staff_name_sc VARCHAR(100),
  staff_name_en VARCHAR(100),
  staff_type VARCHAR(10),
  staff_status INT NOT NULL DEFAULT 1,
  staff_salary_disc DECIMAL(5,2) NOT NULL DEFAULT 0
);

CREATE TABLE pay_group (
  payGrp_id INT NOT NULL PRIMARY KEY,
  payGrp_item_name_tc VARCHAR(100),
  payGrp_item_name_sc VARCHAR(100),
  payGrp_item_name_en VARCHAR(100)
);

CREATE TABLE pay_item (
  payItem_id INT NOT NULL PRIMARY KEY,
  payGrp_id INT,
  payItem_name_tc VARCHAR(100),
  payItem_name_sc VARCHAR(100),
  payItem_name_en VARCHAR(100),
  payItem_package INT NOT NULL DEFAULT 0
);

CREATE TABLE salary (
  salary_id INT AUTO_INCREMENT PRIMARY KEY,
  staff_id VARCHAR(20) NOT NULL,
  payGrp_id INT,
  payItem_id INT,
  salary_cal_method VARCHAR(20),
  salary_amt DECIMAL(10,2),
  salary_formula VARCHAR(200),
  create_by VARCHAR(50),
  create_dt DATETIME,
  update_by VARCHAR(50),
  update_dt DATETIME
);

CREATE TABLE cmp_schedule (
  cmpSchedule_id INT AUTO_INCREMENT PRIMARY KEY,
  staff_id VARCHAR(20),
  cmpSchedule_location_id INT,
  cmpSchedule_all INT,
  cmpSchedule_start_time DATE,
  cmpSchedule_end_time DATE,
  cmpSchedule_mon VARCHAR(500),
  cmpSchedule_tue VARCHAR(500),
  cmpSchedule_wed VARCHAR(500),
  cmpSchedule_thu VARCHAR(500),
  cmpSchedule_fri VARCHAR(500),
  cmpSchedule_sat VARCHAR(500),
  cmpSchedule_sun VARCHAR(500),
  cmpSchedule_status INT,
  create_by VARCHAR(50),
  create_dt DATETIME,
  update_by VARCHAR(50),
  update_dt DATETIME
);

CREATE TABLE cmp_order (
  staff_id VARCHAR(20) NOT NULL,
  location_id VARCHAR(20) NOT NULL,
  cmp_order INT NOT NULL,
  update_by VARCHAR(50),
  update_dt DATETIME,
  PRIMARY KEY (staff_id, location_id)
);

CREATE TABLE database_backup (
  dbBackup_id INT AUTO_INCREMENT PRIMARY KEY,
  dbBackup_status INT NOT NULL,
  dbBackup_dt DATETIME NOT NULL,
  dbBackup_by VARCHAR(50)
);

INSERT INTO general_setting (genSet_name, genSet_val) VALUES
  ('schedule_use', '0'),
  ('consult_list', '0'),
  ('dispense_label_lang', '0'),
  ('dispense_label_lang_selection', '0'),
  ('packing_machine_installed', '0'),
  ('pres_dispenser_sign', '0'),
  ('PrintRecript_CMPSignature', '0'),
  ('packing_per_time', '1'),
  ('packing_weight_per_pack', '10'),
  ('dispense_threshold', '0.5'),
  ('dispense_less_thre_method', '0'),
  ('dispense_large_thre_method', '0'),
  ('dispense_true_increase', '0'),
  ('dispense_false_increase', '0'),
  ('balance_port', 'COM1'),
  ('dispense_notice', '5'),
  ('dispense_unit', 'g'),
  ('ask_print_pres', '1'),
  ('ask_print_receipt', '1'),
  ('pres_show_age', '0'),
  ('pres_age_grpA_frm', '0'),
  ('pres_age_grpA_to', '12'),
  ('pres_age_grpB_frm', '13'),
  ('pres_age_grpB_to', '17'),
  ('pres_age_grpC_frm', '18'),
  ('pres_age_grpC_to', '64'),
  ('pres_age_grpD_frm', '65'),
  ('pres_age_grpD_to', '99'),
  ('get_med_use', '0'),
  ('payment_dispense', '0'),
  ('pat_field', '1;1;1;1;1;1;1'),
  ('patient_label_size', 'A6'),
  ('backup_image', '0'),
  ('backup_path', ''),
  ('pwd_min_length', '6'),
  ('pwd_expiry_days', '90');

USE tcma_log;

CREATE TABLE report_header (
  header_id INT AUTO_INCREMENT PRIMARY KEY,
  header_tc VARCHAR(200),
  header_sc VARCHAR(200),
  header_en VARCHAR(200)
);
