-- The control's database: posts, and replies that name their post in ReplyTo.
CREATE TABLE Posts (ID INTEGER PRIMARY KEY AUTOINCREMENT, Name TEXT, Email TEXT, MessageTopic TEXT,
  Message TEXT, MessageTime DATETIME, LastReplyTime DATETIME);
CREATE TABLE Replies (ID INTEGER PRIMARY KEY AUTOINCREMENT, Name TEXT, Email TEXT, Message TEXT,
  MessageTime DATETIME, ReplyTo INTEGER);
WITH RECURSIVE n(i) AS (SELECT 1 UNION ALL SELECT i + 1 FROM n WHERE i < 11)
INSERT INTO Posts (Name, Email, MessageTopic, Message, MessageTime, LastReplyTime)
  SELECT 'Visitor ' || i, 'visitor' || i || '@example.com', 'Topic ' || i, 'Message ' || i,
    datetime('2026-01-01 09:00:00', '+' || i || ' days'), datetime('2026-01-01 09:00:00', '+' || i || ' days') FROM n;
INSERT INTO Replies (Name, Email, Message, MessageTime, ReplyTo) VALUES
  ('Helper', 'helper@example.com', 'Reply to the first post', '2026-02-01 09:00:00', 1);
UPDATE Posts SET LastReplyTime = '2026-02-01 09:00:00' WHERE ID = 1;
