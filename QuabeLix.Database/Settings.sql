-- Settings database: the user's settings, the text styles and the colour schemes.
-- Booleans are 'True'/'False' text; colours are '#AARRGGBB' text; sizes and spacings are WPF units.

CREATE TABLE UserSetting (Key TEXT PRIMARY KEY NOT NULL, TextValue TEXT NOT NULL DEFAULT '', IntegerValue INTEGER NOT NULL DEFAULT 0, BooleanValue TEXT NOT NULL DEFAULT 'False', DoubleValue REAL NOT NULL DEFAULT 0);

CREATE TABLE Style (StyleID INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL, Name TEXT NOT NULL, IsReadOnly TEXT NOT NULL,
    NameFontFamily TEXT NOT NULL, HeadingFontFamily TEXT NOT NULL, TextFontFamily TEXT NOT NULL,
    NameFontSize REAL NOT NULL, HeadingFontSize REAL NOT NULL, TextFontSize REAL NOT NULL,
    SectionSpacing REAL NOT NULL, CategorySpacing REAL NOT NULL, ParagraphSpacing REAL NOT NULL, QuantityColumnWidth REAL NOT NULL);

CREATE TABLE ColorScheme (ColorSchemeID INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL, Name TEXT NOT NULL, IsReadOnly TEXT NOT NULL,
    NameColor TEXT NOT NULL, HeadingColor TEXT NOT NULL, InformationHeadingColor TEXT NOT NULL, TextColor TEXT NOT NULL,
    IngredientHighlightColor TEXT NOT NULL, BackgroundColor TEXT NOT NULL, InformationBoxBorderColor TEXT NOT NULL);

-- The built-in style and colour scheme: they can be viewed and copied, not edited or deleted.
INSERT INTO Style (StyleID, Name, IsReadOnly, NameFontFamily, HeadingFontFamily, TextFontFamily,
    NameFontSize, HeadingFontSize, TextFontSize, SectionSpacing, CategorySpacing, ParagraphSpacing, QuantityColumnWidth)
VALUES (1, 'Standard', 'True', 'Georgia', 'Georgia', 'Segoe UI', 28, 18, 14, 18, 10, 6, 100);

INSERT INTO ColorScheme (ColorSchemeID, Name, IsReadOnly, NameColor, HeadingColor, InformationHeadingColor, TextColor,
    IngredientHighlightColor, BackgroundColor, InformationBoxBorderColor)
VALUES (1, 'Standard', 'True', '#FF5A2D0C', '#FF8B4513', '#FF8B4513', '#FF000000', '#FF2E6B30', '#FFFFFFFF', '#FFC8B496');

-- Every setting the program reads or updates without inserting it first. DisplayTimeFormat,
-- EditTimeFormat and RecipeListItemTemplate are inserted at start-up when missing; the custom unit
-- names ("UnitDisplay <unit>", "UnitDisplayPlural <unit>") are optional.
INSERT INTO UserSetting (Key, IntegerValue) VALUES ('SelectedStyleID', 1), ('SelectedColorSchemeID', 1),
    ('SelectedUnitDisplay', 0);

INSERT INTO UserSetting (Key, BooleanValue) VALUES ('ShowIngredientsHeading', 'True'), ('ShowDirectionsHeading', 'True'),
    ('ShowVariationsHeading', 'True'), ('ShowNotesHeading', 'True'), ('DescriptionItalic', 'True'),
    ('HighlightIngredients', 'True'), ('IngredientsBold', 'False'), ('CheckForUpdatesAutomatically', 'True'),
    ('MainWindowIsMaximized', 'False'), ('ViewWeeklyPlanner', 'True');

INSERT INTO UserSetting (Key, DoubleValue) VALUES ('MainWindowLeft', 50), ('MainWindowTop', 50),
    ('MainWindowWidth', 1000), ('MainWindowHeight', 700), ('RecipeEditDialogHeight', 728), ('RecipeEditDialogWidth', 500);

-- Value1 holds the registration's product key; a new installation has none.
INSERT INTO UserSetting (Key, TextValue) VALUES ('RecipeView', 'page'), ('Value1', '');
