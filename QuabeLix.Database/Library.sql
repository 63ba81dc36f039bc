-- Recipe library, schema version 3. Booleans are stored as 'True'/'False'; Categories and Tags
-- are packed little-endian Int32 arrays (NULL or empty = none); times are minutes.

CREATE TABLE Recipe (RecipeID INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL, Name TEXT NOT NULL, WebAddress TEXT NOT NULL, PreparationTime INTEGER, CookingTime INTEGER, InactiveTime INTEGER, TotalTime INTEGER, Servings INTEGER, Yield TEXT NOT NULL, Favorite TEXT NOT NULL, TrySoon TEXT NOT NULL, Prepared TEXT NOT NULL, Deleted TEXT NOT NULL, Categories BLOB, Tags BLOB);
CREATE INDEX IDX_RECIPE_SERVINGS ON Recipe(Servings ASC);
CREATE INDEX IDX_RECIPE_PREPARATIONTIME ON Recipe(PreparationTime ASC);
CREATE INDEX IDX_RECIPE_COOKINGTIME ON Recipe(CookingTime ASC);
CREATE INDEX IDX_RECIPE_INACTIVETIME ON Recipe(InactiveTime ASC);
CREATE INDEX IDX_RECIPE_TOTALTIME ON Recipe(TotalTime ASC);

-- The recipe texts, one row per recipe with docid = RecipeID.
CREATE VIRTUAL TABLE RecipeFullText USING fts4(Name, Description, Ingredients, Directions, Variations, Notes, Cookbook, Website, Source, Author);

-- Filename is the file's name in the Photos folder; SortOrder is 1-based and may have gaps.
CREATE TABLE RecipePhoto (RecipePhotoID INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL, RecipeID INTEGER NOT NULL, Filename TEXT NOT NULL, SortOrder INTEGER NOT NULL, Deleted TEXT NOT NULL);

-- Meal planner entries; CalendarDate is 'yyyy/MM/dd'.
CREATE TABLE CalendarRecipe (CalendarRecipeID INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL, RecipeID INTEGER NOT NULL, CalendarDate TEXT NOT NULL, SortOrder INTEGER NOT NULL, Deleted TEXT NOT NULL);

-- User categories.
CREATE TABLE Tag (TagID INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL, Name TEXT NOT NULL);

CREATE TABLE Version (VersionNumber INTEGER NOT NULL);
INSERT INTO Version (VersionNumber) VALUES (3);
