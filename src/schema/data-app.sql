CREATE TABLE IF NOT EXISTS settings (key TEXT PRIMARY KEY, value TEXT);
PRAGMA user_version = 4;
