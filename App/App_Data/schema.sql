CREATE TABLE IF NOT EXISTS ninja_keys_license_codes (
  GUID VARCHAR(64) NOT NULL PRIMARY KEY,
  LicenseKey VARCHAR(128) NOT NULL,
  SchemeGUID VARCHAR(64) NOT NULL,
  RoboTimeStamp DATETIME NOT NULL
);
CREATE TABLE IF NOT EXISTS ninja_keys_license_codes_params (
  LicenseCodeGUID VARCHAR(64) NOT NULL PRIMARY KEY,
  RoboTimeStamp DATETIME NOT NULL
);
CREATE TABLE IF NOT EXISTS ninja_keys_license_codes_phoneids (
  LicenseKey VARCHAR(128) NOT NULL,
  PhoneId VARCHAR(128) NOT NULL,
  RoboTimeStamp DATETIME NOT NULL,
  PRIMARY KEY (LicenseKey, PhoneId)
);
CREATE TABLE IF NOT EXISTS sync_phoneids_deletes (
  LicenseKey VARCHAR(128) NOT NULL,
  PhoneId VARCHAR(128) NOT NULL,
  RoboTimeStamp DATETIME NOT NULL
);
