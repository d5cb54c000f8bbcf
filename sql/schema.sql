-- Tables of the SQL catalogue (BraviNo) and of CommonTools' SqlUtils, for MariaDB / MySQL.
CREATE TABLE IF NOT EXISTS dataset_elements (
  id INT AUTO_INCREMENT PRIMARY KEY,
  app_name VARCHAR(255) NOT NULL,
  group_name VARCHAR(255) NOT NULL,
  dataset_full_name VARCHAR(512) NOT NULL,
  velraro_path VARCHAR(1024) NOT NULL,
  binary_path VARCHAR(1024) NULL,
  writing TINYINT(1) NOT NULL DEFAULT 0,
  first_date DATETIME(6) NULL,
  last_date DATETIME(6) NULL,
  updated_on DATETIME(6) NULL,
  created_on DATETIME(6) NULL
);

CREATE TABLE IF NOT EXISTS apps (
  SID INT AUTO_INCREMENT PRIMARY KEY,
  name VARCHAR(255) NOT NULL
);

CREATE TABLE IF NOT EXISTS rs_pilot_variables (
  id INT AUTO_INCREMENT PRIMARY KEY,
  app_SID INT NOT NULL,
  pilot_name VARCHAR(512) NOT NULL,
  var_name VARCHAR(512) NOT NULL,
  var_value VARCHAR(512) NULL
);

CREATE TABLE IF NOT EXISTS regulation_values (
  id INT AUTO_INCREMENT PRIMARY KEY,
  execution_SID INT NOT NULL,
  station VARCHAR(255) NOT NULL,
  time DATETIME NOT NULL,
  value FLOAT NULL
);
