-- The tpsms database with the tables and columns the schedule page uses, and the reference rows it
-- needs to open: sender IDs and country codes (Malaysia among them).
CREATE DATABASE IF NOT EXISTS tpsms CHARACTER SET utf8mb4;
USE tpsms;

CREATE TABLE IF NOT EXISTS cmzsenderid (
  id INT AUTO_INCREMENT PRIMARY KEY,
  SenderName VARCHAR(11) NOT NULL,
  delflag TINYINT NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS cmzcountrycode (
  id INT AUTO_INCREMENT PRIMARY KEY,
  code VARCHAR(5) NOT NULL,
  country VARCHAR(50) NOT NULL,
  delflag TINYINT NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS schedule (
  Id INT AUTO_INCREMENT PRIMARY KEY,
  ScheduleName VARCHAR(100) NOT NULL
);

CREATE TABLE IF NOT EXISTS sms (
  smsid INT AUTO_INCREMENT PRIMARY KEY,
  RecipientId VARCHAR(20),
  Recipient VARCHAR(20) NOT NULL,
  Msg TEXT NOT NULL,
  `Type` INT NOT NULL,
  MsgType INT NOT NULL,
  SenderId INT NOT NULL,
  ScheduleId INT NOT NULL,
  CreatedDate DATETIME NOT NULL,
  PlanSendDate DATETIME NOT NULL,
  IsSend TINYINT NOT NULL DEFAULT 0,
  CreatedBy VARCHAR(50)
);

CREATE TABLE IF NOT EXISTS contactdetails (
  RecipientId VARCHAR(20) NOT NULL,
  GroupId VARCHAR(20) NOT NULL,
  ContactNo VARCHAR(200) NOT NULL
);

INSERT INTO cmzsenderid (id, SenderName) VALUES (1, 'INFO'), (2, 'PROMO')
  ON DUPLICATE KEY UPDATE SenderName = VALUES(SenderName);
INSERT INTO cmzcountrycode (id, code, country) VALUES (1, '60', 'Malaysia'), (2, '65', 'Singapore'), (3, '62', 'Indonesia')
  ON DUPLICATE KEY UPDATE code = VALUES(code);

CREATE USER IF NOT EXISTS 'tpsms'@'%' IDENTIFIED BY 'tpsms';
GRANT ALL ON tpsms.* TO 'tpsms'@'%';
