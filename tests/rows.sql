INSERT INTO t_Customize VALUES (1, 'Color', 'Background', 'Blue'), (2, 'Size', 'Font', NULL);
