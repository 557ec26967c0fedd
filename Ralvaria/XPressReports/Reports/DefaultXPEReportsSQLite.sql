INSERT OR REPLACE INTO xpr_report_sections (id, name, visible) VALUES (1, 'Muster', 1);
INSERT OR REPLACE INTO xpr_reports (id, name, parent_section_id, sql_query, is_default, visible) VALUES (1, 'Past Muster', 1, 'SELECT m.name AS muster, ma.user_name, ma.badge_no, ma.status, ma.timestamp FROM muster_activities ma JOIN musters m ON m.id = ma.muster_id WHERE ma.muster_id = @muster_id AND ma.deleted_at IS NULL ORDER BY ma.user_name', 1, 1);
INSERT OR REPLACE INTO xpr_filters (id, name, default_value) VALUES (1, 'muster_id', '');
INSERT OR REPLACE INTO xpr_report_filters (id, report_id, filter_id) VALUES (1, 1, 1);
