-- Attachments (Sys.FileUploadManager): files uploaded and not stored yet (fileDetailTemp) and stored files (fileDetail).
-- fimPK is the key the row's attachFilesCode holds, fidDNo numbers the files of a key (1, 2, ...), fidName is the file
-- name without extension, fidExtension the extension with the dot, fidPath the virtual path of the saved file.
CREATE TABLE fileDetailTemp (fimPK varchar(50), fidDNo int, fidName varchar(200), fidExtension varchar(20), fidPath varchar(500),
  fidSize int, CreateUserName varchar(50), CreateUserNo int, CreateDTime timestamp, PRIMARY KEY (fimPK, fidDNo));
CREATE TABLE fileDetail (fimPK varchar(50), fidDNo int, fidName varchar(200), fidExtension varchar(20), fidPath varchar(500),
  fidSize int, CreateUserName varchar(50), CreateUserNo int, CreateDTime timestamp, PRIMARY KEY (fimPK, fidDNo));
