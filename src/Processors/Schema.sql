CREATE TABLE IF NOT EXISTS GlobalOption (Name TEXT PRIMARY KEY, Value TEXT);
CREATE TABLE IF NOT EXISTS HistoricalIndex (HistoricalIndexId INTEGER PRIMARY KEY, ParentId INTEGER, Name TEXT, IsRemoved INTEGER, IsRestricted INTEGER, LastModified TEXT);
CREATE TABLE IF NOT EXISTS HistoricalIndexImage (HistoricalIndexImageId INTEGER PRIMARY KEY, HistoricalIndexId INTEGER, FileName TEXT, PageNumber INTEGER);
CREATE TABLE IF NOT EXISTS Document (DocumentId INTEGER PRIMARY KEY, RecordedDate TEXT);
CREATE TABLE IF NOT EXISTS RecordSyncQueue (RecordSyncQueueId INTEGER PRIMARY KEY, DocumentId INTEGER, IsChecked INTEGER DEFAULT 0, Message TEXT);
CREATE TABLE IF NOT EXISTS HistoricalIndexRecordSyncQueue (HistoricalIndexRecordSyncQueueId INTEGER PRIMARY KEY, HistoricalIndexId INTEGER, IsChecked INTEGER DEFAULT 0, Message TEXT);
CREATE TABLE IF NOT EXISTS TorrensCertificateType (TorrensCertificateTypeId INTEGER PRIMARY KEY, Description TEXT, InternalType INTEGER, IsActive INTEGER);
CREATE TABLE IF NOT EXISTS TorrensCertificate (TorrensCertificateId INTEGER PRIMARY KEY, CertificateNumber TEXT UNIQUE, TorrensCertificateTypeId INTEGER);
