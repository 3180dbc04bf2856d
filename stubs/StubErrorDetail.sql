-- The error table of the POSUtilSQL stand-in: InsertErrorDetail writes here.
CREATE TABLE StubErrorDetail (ErrorID INT AUTO_INCREMENT PRIMARY KEY, ErrorDate DATETIME NOT NULL, ErrorText TEXT NOT NULL);
