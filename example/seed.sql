-- Sample rows for the example site, put in place as the site's sign-up and editors would.
INSERT INTO Users (UserID, UserName, UserIsActive) VALUES ('ann', 'Ann', 1);
INSERT INTO Topics (TopicCategoryID, TopicAuthorUserID, TopicTitle, TopicSummary, TopicKeyWord, TopicBody,
  TopicAddDate, TopicViewCounter, TopicTotalRate, TopicCountRate, TopicStatus)
VALUES (1, 'ann', 'Welcome', 'The first topic', 'welcome', 'Hello from the example site.', GETDATE(), 0, 0, 0, 1),
  (1, 'ann', 'Thumbnails', 'How pictures shrink', 'thumb', 'ThumbHandler keeps the ratio.', GETDATE(), 0, 0, 0, 1);
