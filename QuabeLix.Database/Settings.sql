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
-- names ("UnitDisplay <unit>", "UnitDisplayPlural <unit>") are at the end.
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

-- The custom unit names of the "Custom" unit display, one singular and one plural setting for each
-- unit 1-56, keyed and first filled with Quantity's built-in names.
INSERT INTO UserSetting (Key, TextValue) VALUES
    ('UnitDisplay teaspoon', 'teaspoon'), ('UnitDisplayPlural teaspoon', 'teaspoons'),
    ('UnitDisplay tablespoon', 'tablespoon'), ('UnitDisplayPlural tablespoon', 'tablespoons'),
    ('UnitDisplay cup', 'cup'), ('UnitDisplayPlural cup', 'cups'),
    ('UnitDisplay pint', 'pint'), ('UnitDisplayPlural pint', 'pints'),
    ('UnitDisplay quart', 'quart'), ('UnitDisplayPlural quart', 'quarts'),
    ('UnitDisplay gallon', 'gallon'), ('UnitDisplayPlural gallon', 'gallons'),
    ('UnitDisplay fluid ounce', 'fluid ounce'), ('UnitDisplayPlural fluid ounce', 'fluid ounces'),
    ('UnitDisplay ounce', 'ounce'), ('UnitDisplayPlural ounce', 'ounces'),
    ('UnitDisplay pound', 'pound'), ('UnitDisplayPlural pound', 'pounds'),
    ('UnitDisplay gram', 'gram'), ('UnitDisplayPlural gram', 'grams'),
    ('UnitDisplay kilogram', 'kilogram'), ('UnitDisplayPlural kilogram', 'kilograms'),
    ('UnitDisplay milligram', 'milligram'), ('UnitDisplayPlural milligram', 'milligrams'),
    ('UnitDisplay liter', 'liter'), ('UnitDisplayPlural liter', 'liters'),
    ('UnitDisplay milliliter', 'milliliter'), ('UnitDisplayPlural milliliter', 'milliliters'),
    ('UnitDisplay deciliter', 'deciliter'), ('UnitDisplayPlural deciliter', 'deciliters'),
    ('UnitDisplay centiliter', 'centiliter'), ('UnitDisplayPlural centiliter', 'centiliters'),
    ('UnitDisplay pinch', 'pinch'), ('UnitDisplayPlural pinch', 'pinches'),
    ('UnitDisplay dash', 'dash'), ('UnitDisplayPlural dash', 'dashes'),
    ('UnitDisplay drop', 'drop'), ('UnitDisplayPlural drop', 'drops'),
    ('UnitDisplay can', 'can'), ('UnitDisplayPlural can', 'cans'),
    ('UnitDisplay package', 'package'), ('UnitDisplayPlural package', 'packages'),
    ('UnitDisplay clove', 'clove'), ('UnitDisplayPlural clove', 'cloves'),
    ('UnitDisplay slice', 'slice'), ('UnitDisplayPlural slice', 'slices'),
    ('UnitDisplay stick', 'stick'), ('UnitDisplayPlural stick', 'sticks'),
    ('UnitDisplay bunch', 'bunch'), ('UnitDisplayPlural bunch', 'bunches'),
    ('UnitDisplay head', 'head'), ('UnitDisplayPlural head', 'heads'),
    ('UnitDisplay piece', 'piece'), ('UnitDisplayPlural piece', 'pieces'),
    ('UnitDisplay each', 'each'), ('UnitDisplayPlural each', 'each'),
    ('UnitDisplay small', 'small'), ('UnitDisplayPlural small', 'small'),
    ('UnitDisplay medium', 'medium'), ('UnitDisplayPlural medium', 'medium'),
    ('UnitDisplay large', 'large'), ('UnitDisplayPlural large', 'large'),
    ('UnitDisplay carton', 'carton'), ('UnitDisplayPlural carton', 'cartons'),
    ('UnitDisplay jar', 'jar'), ('UnitDisplayPlural jar', 'jars'),
    ('UnitDisplay bottle', 'bottle'), ('UnitDisplayPlural bottle', 'bottles'),
    ('UnitDisplay box', 'box'), ('UnitDisplayPlural box', 'boxes'),
    ('UnitDisplay bag', 'bag'), ('UnitDisplayPlural bag', 'bags'),
    ('UnitDisplay envelope', 'envelope'), ('UnitDisplayPlural envelope', 'envelopes'),
    ('UnitDisplay container', 'container'), ('UnitDisplayPlural container', 'containers'),
    ('UnitDisplay packet', 'packet'), ('UnitDisplayPlural packet', 'packets'),
    ('UnitDisplay sprig', 'sprig'), ('UnitDisplayPlural sprig', 'sprigs'),
    ('UnitDisplay leaf', 'leaf'), ('UnitDisplayPlural leaf', 'leaves'),
    ('UnitDisplay stalk', 'stalk'), ('UnitDisplayPlural stalk', 'stalks'),
    ('UnitDisplay ear', 'ear'), ('UnitDisplayPlural ear', 'ears'),
    ('UnitDisplay loaf', 'loaf'), ('UnitDisplayPlural loaf', 'loaves'),
    ('UnitDisplay sheet', 'sheet'), ('UnitDisplayPlural sheet', 'sheets'),
    ('UnitDisplay strip', 'strip'), ('UnitDisplayPlural strip', 'strips'),
    ('UnitDisplay cube', 'cube'), ('UnitDisplayPlural cube', 'cubes'),
    ('UnitDisplay handful', 'handful'), ('UnitDisplayPlural handful', 'handfuls'),
    ('UnitDisplay scoop', 'scoop'), ('UnitDisplayPlural scoop', 'scoops'),
    ('UnitDisplay inch', 'inch'), ('UnitDisplayPlural inch', 'inches'),
    ('UnitDisplay dozen', 'dozen'), ('UnitDisplayPlural dozen', 'dozens'),
    ('UnitDisplay square', 'square'), ('UnitDisplayPlural square', 'squares'),
    ('UnitDisplay fillet', 'fillet'), ('UnitDisplayPlural fillet', 'fillets'),
    ('UnitDisplay link', 'link'), ('UnitDisplayPlural link', 'links'),
    ('UnitDisplay jigger', 'jigger'), ('UnitDisplayPlural jigger', 'jiggers'),
    ('UnitDisplay per serving', 'per serving'), ('UnitDisplayPlural per serving', 'per serving');
