-- The tables and columns that CyreRia's and ObraDex's SQL uses.
CREATE TABLE IF NOT EXISTS settings (
  DruhNastavenia VARCHAR(50) NOT NULL PRIMARY KEY,
  Hodnota TEXT
);
-- The programs only update the licence marker row, so it is made here.
INSERT IGNORE INTO settings (DruhNastavenia, Hodnota) VALUES ('Lk', '');

CREATE TABLE IF NOT EXISTS machines (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  DeviceName VARCHAR(100),
  Status VARCHAR(50),
  MachineNo INT,
  CommType VARCHAR(50),
  BaudRate INT,
  IP VARCHAR(50),
  Port VARCHAR(10),
  SerialNumber VARCHAR(100),
  FirmwareVer VARCHAR(100),
  IdPrevadzka VARCHAR(50)
);
