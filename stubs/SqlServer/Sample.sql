-- Sample data for the SQL Server stand-in: iType 0 is a group, any other a product.
INSERT INTO tblIMS_GroupComponentProduct (iId, iParentID, iTreeId, iType, chName, chNote, iPrice, bwebshow) VALUES
(1, 0, 2, 0, 'لوازم برقی', NULL, NULL, 1),
(2, 0, 1, 0, 'ابزار', NULL, NULL, 1),
(3, 2, 2, 1, 'دریل', 'دریل چکشی ۱۳ میلیمتر', 1250000, 1),
(4, 2, 1, 1, 'پیچ گوشتی', NULL, 85000, 1),
(5, 1, 2, 0, 'کابل', NULL, NULL, 1),
(6, 1, 1, 1, 'لامپ', 'کم مصرف', 45000, 1),
(7, 5, 1, 1, 'کابل مسی', 'هر متر', 32000, 1),
(8, 2, 3, 1, 'اره', 'ناموجود', 99000, 0),
(9, 0, 3, 0, 'بایگانی', NULL, NULL, 0),
(10, 9, 1, 1, 'چراغ قوه', 'قدیمی', 77000, 1);
INSERT INTO tblIMS_UserAccess (iPId, iUserId) VALUES (900, 546);
