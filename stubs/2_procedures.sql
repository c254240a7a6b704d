-- Stand-in for the booking database's functions and stored procedures (SQL Server), as PostgreSQL
-- functions in schema dbo; a procedure's output arguments are INOUT.
SET search_path = dbo;

CREATE FUNCTION GETDATE() RETURNS timestamp LANGUAGE sql AS $$ SELECT localtimestamp(0)::timestamp $$;

-- Only the unit Form1 passes: hh (hours).
CREATE FUNCTION DATEADD(p_unit text, p_n int, p_date timestamp) RETURNS timestamp LANGUAGE sql AS $$
    SELECT p_date + make_interval(hours => p_n) WHERE lower(p_unit) = 'hh' $$;

-- Replaces the markers ¤YYYY ¤MM ¤DD ¤HH ¤NN ¤SS with the date's parts.
CREATE FUNCTION FormatDate(p_date timestamp, p_format text) RETURNS text LANGUAGE sql AS $$
    SELECT replace(replace(replace(replace(replace(replace(p_format,
        chr(164) || 'YYYY', to_char(p_date, 'YYYY')), chr(164) || 'MM', to_char(p_date, 'MM')),
        chr(164) || 'DD', to_char(p_date, 'DD')), chr(164) || 'HH', to_char(p_date, 'HH24')),
        chr(164) || 'NN', to_char(p_date, 'MI')), chr(164) || 'SS', to_char(p_date, 'SS')) $$;

CREATE FUNCTION SysValGet(p_name varchar, INOUT p_value varchar) LANGUAGE plpgsql AS $$
BEGIN
    SELECT Vaerdi INTO p_value FROM SysVariabler WHERE VariableNavn = p_name;
END $$;

-- Updates the resource's task that has the calendar UID, else creates a task booked from the calendar.
CREATE FUNCTION mseInsUpdTask(p_resid int, p_uid varchar, p_url varchar, p_subject varchar, p_start timestamp,
                              p_end timestamp, p_sensitivity int, p_priority int, p_content text) RETURNS void LANGUAGE plpgsql AS $$
DECLARE v_task int;
BEGIN
    SELECT TaskId INTO v_task FROM TaskRes WHERE ResId = p_resid AND MseUID = p_uid;
    IF v_task IS NULL THEN
        INSERT INTO Task (subject, StartDate, EndDate, text, sensitivity, priority)
            VALUES (p_subject, p_start, p_end, p_content, coalesce(p_sensitivity, 0), coalesce(p_priority, 1))
            RETURNING TaskId INTO v_task;
        INSERT INTO TaskRes (TaskId, ResId, Origin, MseUID, MseURL) VALUES (v_task, p_resid, 'MSE', p_uid, p_url);
    ELSE
        UPDATE Task SET subject = p_subject, StartDate = p_start, EndDate = p_end, text = p_content,
                        sensitivity = coalesce(p_sensitivity, 0), priority = coalesce(p_priority, 1)
            WHERE TaskId = v_task;
        UPDATE TaskRes SET MseURL = p_url WHERE TaskId = v_task AND ResId = p_resid;
    END IF;
END $$;

-- Removes the resource's bookings of the UID, and each task that no other resource holds.
CREATE FUNCTION mseDelTask(p_resid int, p_uid varchar) RETURNS void LANGUAGE sql AS $$
    WITH d AS (DELETE FROM TaskRes WHERE ResId = p_resid AND MseUID = p_uid RETURNING TaskId)
    DELETE FROM Task t WHERE t.TaskId IN (SELECT TaskId FROM d)
        AND NOT EXISTS (SELECT 1 FROM TaskRes r WHERE r.TaskId = t.TaskId AND r.ResId <> p_resid) $$;

-- Removes the resource's bookings that came from the calendar.
CREATE FUNCTION mseDelUser(p_resid int) RETURNS void LANGUAGE sql AS $$
    WITH d AS (DELETE FROM TaskRes WHERE ResId = p_resid AND Origin = 'MSE' RETURNING TaskId)
    DELETE FROM Task t WHERE t.TaskId IN (SELECT TaskId FROM d)
        AND NOT EXISTS (SELECT 1 FROM TaskRes r WHERE r.TaskId = t.TaskId AND r.ResId <> p_resid) $$;

-- Queues a write request (type 5) for each of the resource's other bookings in the scan window.
CREATE FUNCTION mseInsertTask(p_resid int, p_daysforward int, p_scanfromdate timestamp) RETURNS void LANGUAGE sql AS $$
    INSERT INTO MseTask (MseTaskType, ResId, TaskId, MseUID, MseURL)
    SELECT 5, r.ResId, r.TaskId, r.MseUID, r.MseURL FROM TaskRes r JOIN Task t ON t.TaskId = r.TaskId
    WHERE r.ResId = p_resid AND r.Origin IS DISTINCT FROM 'MSE'
      AND t.StartDate >= p_scanfromdate AND t.StartDate::date <= current_date + p_daysforward $$;

CREATE FUNCTION mseMarkTask(p_taskid int, p_resid int, p_uid varchar, p_url varchar) RETURNS void LANGUAGE sql AS $$
    UPDATE TaskRes SET MseUID = p_uid, MseURL = p_url WHERE TaskId = p_taskid AND ResId = p_resid $$;

-- Reads the booking and its task; every output is NULL when there is none, the body stays when empty.
CREATE FUNCTION MseGetTaskInfo(p_resid int, p_taskid int, INOUT p_uid varchar, INOUT p_url varchar, INOUT p_subject varchar,
                               INOUT p_starttime timestamp, INOUT p_endtime timestamp, INOUT p_taskbody text) LANGUAGE plpgsql AS $$
BEGIN
    SELECT r.MseUID, r.MseURL, t.subject, t.StartDate, t.EndDate, coalesce(t.text, p_taskbody)
        INTO p_uid, p_url, p_subject, p_starttime, p_endtime, p_taskbody
        FROM TaskRes r JOIN Task t ON t.TaskId = r.TaskId WHERE r.ResId = p_resid AND r.TaskId = p_taskid;
END $$;

CREATE FUNCTION MseEventLogUpdate(p_version varchar, p_msg text, p_desc text) RETURNS void LANGUAGE sql AS $$
    INSERT INTO EventLog (Version, Msg, Description) VALUES (p_version, p_msg, p_desc) $$;

-- Deletes processed requests created before the date.
CREATE FUNCTION mseCleanSyncDb(p_date timestamp) RETURNS void LANGUAGE sql AS $$
    DELETE FROM MseTask WHERE MseTaskStatus = 1 AND CreateDate < p_date $$;
