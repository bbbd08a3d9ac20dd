-- Schema of a newsroom database for the SQL Server stand-in, with one sample story. A database
-- file that is missing is created from this.
CREATE TABLE Stories (
    Reference INTEGER PRIMARY KEY,
    WebBodyShort TEXT,
    Title TEXT,
    Abstract TEXT,
    Body TEXT,
    Created TEXT
);
CREATE TABLE StoryAttachments (
    StoryReference INTEGER,
    ImageFilename TEXT,
    position INTEGER
);
INSERT INTO Stories VALUES (1001, 'Council approves new bridge', 'Council approves new bridge',
    'The river crossing will open in 2028.',
    'The town council voted on Tuesday to build a second bridge across the river. Work starts next spring & is due to end in 2028.',
    '2026-12-15 09:30:00');
INSERT INTO StoryAttachments VALUES (1001, 'bridge.png', 1);
