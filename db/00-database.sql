-- The application's database and its user (TCP on localhost; MariaDB's root signs in by socket only).
CREATE DATABASE IF NOT EXISTS obrivia CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS 'obrivia'@'localhost' IDENTIFIED BY 'obrivia';
CREATE USER IF NOT EXISTS 'obrivia'@'127.0.0.1' IDENTIFIED BY 'obrivia';
GRANT ALL PRIVILEGES ON obrivia.* TO 'obrivia'@'localhost';
GRANT ALL PRIVILEGES ON obrivia.* TO 'obrivia'@'127.0.0.1';
FLUSH PRIVILEGES;
