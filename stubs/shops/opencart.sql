-- Stand-in for the OpenCart shop's database (MySQL, table prefix oc_): only the tables that the
-- 025 plug-ins' SQL names, with the columns that SQL reads and writes. Loaded by opencart.py --reset.
-- As in OpenCart, the text columns of orders, customers and addresses are never NULL.
DROP TABLE IF EXISTS oc_setting, oc_language, oc_category, oc_category_description, oc_category_to_store,
  oc_customer_group, oc_customer_group_description, oc_manufacturer, oc_manufacturer_to_store,
  oc_product, oc_product_description, oc_product_to_category, oc_product_to_store, oc_product_image,
  oc_product_special, oc_url_alias, `oc_option`, oc_option_description, oc_option_value,
  oc_option_value_description, oc_product_option, oc_product_option_value, `oc_order`, oc_order_product,
  oc_order_option, oc_order_total, oc_order_status, oc_customer, oc_address;

CREATE TABLE oc_setting (setting_id INT AUTO_INCREMENT PRIMARY KEY, store_id INT NOT NULL DEFAULT 0,
  `group` VARCHAR(32) NOT NULL DEFAULT '', `key` VARCHAR(64) NOT NULL, value TEXT, serialized TINYINT NOT NULL DEFAULT 0);
CREATE TABLE oc_language (language_id INT PRIMARY KEY, name VARCHAR(32), code VARCHAR(5), status TINYINT NOT NULL DEFAULT 1);
CREATE TABLE oc_category (category_id INT PRIMARY KEY, image VARCHAR(255), parent_id INT NOT NULL DEFAULT 0,
  top TINYINT NOT NULL DEFAULT 0, `column` INT NOT NULL DEFAULT 0, sort_order INT NOT NULL DEFAULT 0,
  status TINYINT NOT NULL DEFAULT 1, date_added DATETIME, date_modified DATETIME);
CREATE TABLE oc_category_description (category_id INT, language_id INT, name VARCHAR(255), description TEXT,
  meta_description VARCHAR(255), meta_keyword VARCHAR(255), PRIMARY KEY (category_id, language_id));
CREATE TABLE oc_category_to_store (category_id INT, store_id INT, PRIMARY KEY (category_id, store_id));
CREATE TABLE oc_customer_group (customer_group_id INT PRIMARY KEY, approval INT NOT NULL DEFAULT 0,
  company_id_display INT NOT NULL DEFAULT 0, company_id_required INT NOT NULL DEFAULT 0,
  tax_id_display INT NOT NULL DEFAULT 0, tax_id_required INT NOT NULL DEFAULT 0, sort_order INT NOT NULL DEFAULT 0);
CREATE TABLE oc_customer_group_description (customer_group_id INT, language_id INT, name VARCHAR(32),
  description TEXT, PRIMARY KEY (customer_group_id, language_id));
CREATE TABLE oc_manufacturer (manufacturer_id INT PRIMARY KEY, name VARCHAR(64), image VARCHAR(255), sort_order INT NOT NULL DEFAULT 0);
CREATE TABLE oc_manufacturer_to_store (manufacturer_id INT, store_id INT, PRIMARY KEY (manufacturer_id, store_id));
CREATE TABLE oc_product (product_id INT PRIMARY KEY, model VARCHAR(64), sku VARCHAR(64), upc VARCHAR(12),
  ean VARCHAR(14), jan VARCHAR(13), isbn VARCHAR(13), mpn VARCHAR(64), location VARCHAR(128),
  quantity INT NOT NULL DEFAULT 0, stock_status_id INT NOT NULL DEFAULT 0, image VARCHAR(255),
  manufacturer_id INT NOT NULL DEFAULT 0, shipping TINYINT NOT NULL DEFAULT 1, price DECIMAL(15,4) NOT NULL DEFAULT 0,
  points INT NOT NULL DEFAULT 0, tax_class_id INT NOT NULL DEFAULT 0, date_available DATE,
  weight DECIMAL(15,8) NOT NULL DEFAULT 0, weight_class_id INT NOT NULL DEFAULT 0, length DECIMAL(15,8) NOT NULL DEFAULT 0,
  width DECIMAL(15,8) NOT NULL DEFAULT 0, height DECIMAL(15,8) NOT NULL DEFAULT 0, length_class_id INT NOT NULL DEFAULT 0,
  subtract TINYINT NOT NULL DEFAULT 1, minimum INT NOT NULL DEFAULT 1, sort_order INT NOT NULL DEFAULT 0,
  status TINYINT NOT NULL DEFAULT 0, date_added DATETIME, date_modified DATETIME, viewed INT NOT NULL DEFAULT 0);
CREATE TABLE oc_product_description (product_id INT, language_id INT, name VARCHAR(255), description TEXT,
  meta_description VARCHAR(255), meta_keyword VARCHAR(255), tag TEXT, PRIMARY KEY (product_id, language_id));
CREATE TABLE oc_product_to_category (product_id INT, category_id INT, PRIMARY KEY (product_id, category_id));
CREATE TABLE oc_product_to_store (product_id INT, store_id INT NOT NULL DEFAULT 0, PRIMARY KEY (product_id, store_id));
CREATE TABLE oc_product_image (product_image_id INT AUTO_INCREMENT PRIMARY KEY, product_id INT, image VARCHAR(255), sort_order INT NOT NULL DEFAULT 0);
CREATE TABLE oc_product_special (product_special_id INT PRIMARY KEY, product_id INT, customer_group_id INT,
  priority INT NOT NULL DEFAULT 1, price DECIMAL(15,4) NOT NULL DEFAULT 0, date_start DATE, date_end DATE);
CREATE TABLE oc_url_alias (url_alias_id INT PRIMARY KEY, query VARCHAR(255), keyword VARCHAR(255));
CREATE TABLE `oc_option` (option_id INT PRIMARY KEY, type VARCHAR(32), sort_order INT NOT NULL DEFAULT 0);
CREATE TABLE oc_option_description (option_id INT, language_id INT, name VARCHAR(128), PRIMARY KEY (option_id, language_id));
CREATE TABLE oc_option_value (option_value_id INT PRIMARY KEY, option_id INT, image VARCHAR(255), sort_order INT NOT NULL DEFAULT 0);
CREATE TABLE oc_option_value_description (option_value_id INT, language_id INT, option_id INT, name VARCHAR(128),
  PRIMARY KEY (option_value_id, language_id));
CREATE TABLE oc_product_option (product_option_id INT PRIMARY KEY, product_id INT, option_id INT, option_value TEXT, required TINYINT NOT NULL DEFAULT 0);
CREATE TABLE oc_product_option_value (product_option_value_id INT PRIMARY KEY, product_option_id INT, product_id INT,
  option_id INT, option_value_id INT, quantity INT NOT NULL DEFAULT 0, subtract TINYINT NOT NULL DEFAULT 0,
  price DECIMAL(15,4) NOT NULL DEFAULT 0, price_prefix VARCHAR(1), points INT NOT NULL DEFAULT 0,
  points_prefix VARCHAR(1), weight DECIMAL(15,8) NOT NULL DEFAULT 0, weight_prefix VARCHAR(1));
CREATE TABLE `oc_order` (order_id INT AUTO_INCREMENT PRIMARY KEY, invoice_no INT NOT NULL DEFAULT 0,
  store_id INT NOT NULL DEFAULT 0, customer_id INT NOT NULL DEFAULT 0, customer_group_id INT NOT NULL DEFAULT 1,
  firstname VARCHAR(32) NOT NULL DEFAULT '', lastname VARCHAR(32) NOT NULL DEFAULT '', email VARCHAR(96) NOT NULL DEFAULT '', telephone VARCHAR(32) NOT NULL DEFAULT '', fax VARCHAR(32) NOT NULL DEFAULT '',
  payment_firstname VARCHAR(32) NOT NULL DEFAULT '', payment_lastname VARCHAR(32) NOT NULL DEFAULT '', payment_company VARCHAR(32) NOT NULL DEFAULT '', payment_company_id VARCHAR(32) NOT NULL DEFAULT '',
  payment_tax_id VARCHAR(32) NOT NULL DEFAULT '', payment_address_1 VARCHAR(128) NOT NULL DEFAULT '', payment_address_2 VARCHAR(128) NOT NULL DEFAULT '', payment_city VARCHAR(128) NOT NULL DEFAULT '',
  payment_postcode VARCHAR(10) NOT NULL DEFAULT '', payment_method VARCHAR(128) NOT NULL DEFAULT '', payment_code VARCHAR(128) NOT NULL DEFAULT '',
  shipping_firstname VARCHAR(32) NOT NULL DEFAULT '', shipping_lastname VARCHAR(32) NOT NULL DEFAULT '', shipping_company VARCHAR(32) NOT NULL DEFAULT '', shipping_company_id VARCHAR(32) NOT NULL DEFAULT '',
  shipping_address_1 VARCHAR(128) NOT NULL DEFAULT '', shipping_address_2 VARCHAR(128) NOT NULL DEFAULT '', shipping_city VARCHAR(128) NOT NULL DEFAULT '',
  shipping_method VARCHAR(128) NOT NULL DEFAULT '', shipping_code VARCHAR(128) NOT NULL DEFAULT '', comment TEXT NOT NULL DEFAULT '', total DECIMAL(15,4) NOT NULL DEFAULT 0,
  order_status_id INT NOT NULL DEFAULT 0, currency_code VARCHAR(3) NOT NULL DEFAULT '', currency_value DECIMAL(15,8) NOT NULL DEFAULT 1,
  date_added DATETIME, date_modified DATETIME);
CREATE TABLE oc_order_product (order_product_id INT AUTO_INCREMENT PRIMARY KEY, order_id INT, product_id INT,
  name VARCHAR(255) NOT NULL DEFAULT '', model VARCHAR(64) NOT NULL DEFAULT '', quantity INT NOT NULL DEFAULT 0, price DECIMAL(15,4) NOT NULL DEFAULT 0,
  total DECIMAL(15,4) NOT NULL DEFAULT 0, tax DECIMAL(15,4) NOT NULL DEFAULT 0, reward INT NOT NULL DEFAULT 0);
CREATE TABLE oc_order_option (order_option_id INT AUTO_INCREMENT PRIMARY KEY, order_id INT, order_product_id INT,
  product_option_id INT NOT NULL DEFAULT 0, product_option_value_id INT NOT NULL DEFAULT 0, name VARCHAR(255) NOT NULL DEFAULT '', value TEXT NOT NULL DEFAULT '', type VARCHAR(32) NOT NULL DEFAULT '');
CREATE TABLE oc_order_total (order_total_id INT AUTO_INCREMENT PRIMARY KEY, order_id INT, code VARCHAR(32) NOT NULL DEFAULT '',
  title VARCHAR(255) NOT NULL DEFAULT '', text VARCHAR(255) NOT NULL DEFAULT '', value DECIMAL(15,4) NOT NULL DEFAULT 0, sort_order INT NOT NULL DEFAULT 0);
CREATE TABLE oc_order_status (order_status_id INT, language_id INT, name VARCHAR(32), PRIMARY KEY (order_status_id, language_id));
CREATE TABLE oc_customer (customer_id INT AUTO_INCREMENT PRIMARY KEY, store_id INT NOT NULL DEFAULT 0,
  firstname VARCHAR(32) NOT NULL DEFAULT '', lastname VARCHAR(32) NOT NULL DEFAULT '', email VARCHAR(96) NOT NULL DEFAULT '', telephone VARCHAR(32) NOT NULL DEFAULT '', fax VARCHAR(32) NOT NULL DEFAULT '',
  password VARCHAR(40) NOT NULL DEFAULT '', salt VARCHAR(9) NOT NULL DEFAULT '', newsletter TINYINT NOT NULL DEFAULT 0, address_id INT NOT NULL DEFAULT 0,
  customer_group_id INT NOT NULL DEFAULT 1, status TINYINT NOT NULL DEFAULT 1, approved TINYINT NOT NULL DEFAULT 1,
  date_added DATETIME);
CREATE TABLE oc_address (address_id INT AUTO_INCREMENT PRIMARY KEY, customer_id INT, firstname VARCHAR(32) NOT NULL DEFAULT '',
  lastname VARCHAR(32) NOT NULL DEFAULT '', company VARCHAR(32) NOT NULL DEFAULT '', company_id VARCHAR(32) NOT NULL DEFAULT '', tax_id VARCHAR(32) NOT NULL DEFAULT '', address_1 VARCHAR(128) NOT NULL DEFAULT '',
  address_2 VARCHAR(128) NOT NULL DEFAULT '', city VARCHAR(128) NOT NULL DEFAULT '', postcode VARCHAR(10) NOT NULL DEFAULT '', country_id INT NOT NULL DEFAULT 0, zone_id INT NOT NULL DEFAULT 0);

-- The shop's own settings: its admin language, the order statuses and the default customer group.
INSERT INTO oc_setting(`group`, `key`, value) VALUES ('config', 'config_admin_language', 'en');
INSERT INTO oc_language(language_id, name, code) VALUES (1, 'English', 'en');
INSERT INTO oc_order_status(order_status_id, language_id, name) VALUES (1, 1, 'Pending'), (2, 1, 'Processing');
INSERT INTO oc_customer_group(customer_group_id) VALUES (1);
INSERT INTO oc_customer_group_description(customer_group_id, language_id, name, description) VALUES (1, 1, 'Default', '');
