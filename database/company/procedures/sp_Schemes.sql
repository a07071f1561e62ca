-- sp_Schemes (company database): investment schemes. Agents, scheme clients, scheme definitions
-- (scheme_set_name), branch scheme-number ranges (branch_scheme_code), scheme accounts
-- (scheme_cart), EMI collections (scheme_payments) and the point-of-sale scheme trial batches
-- (SCHEME_TRIAL), dispatched on OpMode inside p_data. Tables come from tables/schemes.sql.
--
-- Answers: saves that the screens read back answer with a Status ('SUCCESS' / 'ERROR') and
-- Message row. Where the caller reads no row or only an exception (deletes of definitions, client
-- profile and nominee updates, the counter's QUICK_JOIN / COLLECT_EMI, whose rows it never reads),
-- a refusal is an error (SIGNAL) with the message.
--
-- Numbering: a join takes its account number from the branch's range in branch_scheme_code
-- (branch code + scheme prefix + number, e.g. 14EG100000; the card number chitno is branch code +
-- number, e.g. 14100000) and advances current_no; a new client gets the next EG#### code.
-- A collection writes one scheme_payments row per installment it covers (under one receipt
-- number, SR + the first row's id) and moves the account's paid counters; the account turns
-- Matured when its last installment is paid.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_Schemes(IN p_data LONGTEXT)
main: BEGIN
    DECLARE v_op        VARCHAR(50)  DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OpMode'), '')));
    DECLARE v_kw        VARCHAR(200) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.keyword'), ''));
    DECLARE v_branch    VARCHAR(100) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.branch'), ''));
    DECLARE v_location  VARCHAR(100) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.location'), ''));
    DECLARE v_schno     VARCHAR(50)  DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.schno'), ''));
    DECLARE v_egcode    VARCHAR(30)  DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.egcode'), '')));
    DECLARE v_agcode    VARCHAR(30)  DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.agcode'), '')));
    DECLARE v_err       VARCHAR(500) DEFAULT NULL;
    DECLARE v_slno      INT DEFAULT 0;
    DECLARE v_id        INT DEFAULT 0;
    DECLARE v_n         BIGINT DEFAULT 0;
    DECLARE v_name      VARCHAR(200) DEFAULT '';
    DECLARE v_mobile    VARCHAR(20)  DEFAULT '';
    DECLARE v_scheme    VARCHAR(100) DEFAULT '';
    DECLARE v_prefix    VARCHAR(20)  DEFAULT '';
    DECLARE v_status    VARCHAR(20)  DEFAULT '';
    DECLARE v_mode      VARCHAR(30)  DEFAULT '';
    DECLARE v_old       VARCHAR(200) DEFAULT NULL;
    DECLARE v_dob       DATE DEFAULT NULL;
    DECLARE v_doj       DATE DEFAULT NULL;
    DECLARE v_from      DATE DEFAULT NULL;
    DECLARE v_to        DATE DEFAULT NULL;
    DECLARE v_client_id INT DEFAULT NULL;
    DECLARE v_cart_id   INT DEFAULT NULL;
    DECLARE v_amount    DECIMAL(14,2) DEFAULT 0;
    DECLARE v_count     INT DEFAULT 1;
    DECLARE v_inst      VARCHAR(30) DEFAULT '';
    -- scheme definition of a join
    DECLARE v_duration      INT DEFAULT 11;
    DECLARE v_scheme_prefix VARCHAR(20) DEFAULT '';
    -- branch range
    DECLARE v_bc_slno   INT DEFAULT NULL;
    DECLARE v_bc_prefix VARCHAR(10) DEFAULT '';
    DECLARE v_bc_branch VARCHAR(100) DEFAULT '';
    DECLARE v_bc_stno   BIGINT DEFAULT 0;
    DECLARE v_bc_edno   BIGINT DEFAULT 0;
    DECLARE v_bc_no     BIGINT DEFAULT 0;
    DECLARE v_full_code VARCHAR(60) DEFAULT '';
    DECLARE v_chitno    VARCHAR(50) DEFAULT '';
    -- collections
    DECLARE v_items     LONGTEXT DEFAULT NULL;
    DECLARE v_default_mode VARCHAR(30) DEFAULT 'CASH';
    DECLARE v_i         INT DEFAULT 0;
    DECLARE v_k         INT DEFAULT 0;
    DECLARE v_items_n   INT DEFAULT 0;
    DECLARE v_pid       INT DEFAULT 0;
    DECLARE v_receipt   VARCHAR(30) DEFAULT '';
    DECLARE v_first_receipt VARCHAR(30) DEFAULT '';
    DECLARE v_saved     INT DEFAULT 0;
    DECLARE v_total_amount DECIMAL(16,2) DEFAULT 0;
    DECLARE i_schno     VARCHAR(50);
    DECLARE i_count     INT;
    DECLARE i_amount    DECIMAL(14,2);
    DECLARE i_each      DECIMAL(14,2);
    DECLARE i_mode      VARCHAR(30);
    DECLARE i_details   VARCHAR(200);
    DECLARE i_txn       VARCHAR(100);
    DECLARE i_agcode    VARCHAR(30);
    DECLARE i_agname    VARCHAR(150);
    DECLARE i_sman      VARCHAR(30);
    DECLARE i_sman_code VARCHAR(30);
    DECLARE i_remarks   VARCHAR(300);
    DECLARE i_cname     VARCHAR(200);
    DECLARE c_cart_id   INT;
    DECLARE c_schno     VARCHAR(50);
    DECLARE c_chitno    VARCHAR(50);
    DECLARE c_egcode    VARCHAR(30);
    DECLARE c_status    VARCHAR(20);
    DECLARE c_paid      INT;
    DECLARE c_total     INT;
    DECLARE c_agcode    VARCHAR(30);
    DECLARE c_agname    VARCHAR(150);
    DECLARE c_cname     VARCHAR(200);

    DECLARE EXIT HANDLER FOR SQLEXCEPTION
    BEGIN
        ROLLBACK;
        RESIGNAL;
    END;

    -- =========================================================================================
    -- Set-up: the tables ship in tables/schemes.sql, so there is nothing left to create.
    -- =========================================================================================
    IF v_op = 'INIT_TABLES' THEN
        SELECT 'SUCCESS' AS Status, 'Scheme tables are ready.' AS Message;
        LEAVE main;
    END IF;

    -- =========================================================================================
    -- Agents
    -- =========================================================================================
    IF v_op = 'GET_AGENTS' THEN
        -- The counter passes its branch name as the keyword, the agents screen an empty one.
        SELECT agent_id, agcode, agent_name, mobile_number, alternate_mobile, email, address,
               address1, address2, address3, pin, post, district, state, dob, doj,
               photo_base64, photo_path, commission_pct, status, branch
        FROM scheme_agents
        WHERE v_kw = ''
           OR branch = v_kw
           OR agcode LIKE CONCAT('%', v_kw, '%')
           OR agent_name LIKE CONCAT('%', v_kw, '%')
           OR mobile_number LIKE CONCAT('%', v_kw, '%')
        ORDER BY agcode;
        LEAVE main;
    END IF;

    IF v_op = 'SAVE_AGENT' THEN
        SET v_id = IFNULL(NULLIF(JSON_VALUE(p_data, '$.agent_id'), ''), 0);
        SET v_name = TRIM(IFNULL(JSON_VALUE(p_data, '$.agent_name'), ''));
        SET v_mobile = TRIM(IFNULL(JSON_VALUE(p_data, '$.mobile_number'), ''));
        SET v_dob = IF(IFNULL(JSON_VALUE(p_data, '$.dob'), '') REGEXP '^[0-9]{4}-[0-9]{2}-[0-9]{2}$', JSON_VALUE(p_data, '$.dob'), NULL);
        SET v_doj = IF(IFNULL(JSON_VALUE(p_data, '$.doj'), '') REGEXP '^[0-9]{4}-[0-9]{2}-[0-9]{2}$', JSON_VALUE(p_data, '$.doj'), NULL);
        IF v_name = '' THEN
            SET v_err = 'Agent Name is required.';
        ELSEIF v_agcode = '' THEN
            SET v_err = 'Agent code is required.';
        ELSEIF v_mobile = '' THEN
            SET v_err = 'Primary Mobile Number (Mobile1) is required.';
        ELSEIF v_id > 0 AND NOT EXISTS (SELECT 1 FROM scheme_agents WHERE agent_id = v_id) THEN
            SET v_err = 'Agent not found.';
        ELSEIF EXISTS (SELECT 1 FROM scheme_agents WHERE agcode = v_agcode AND agent_id <> v_id) THEN
            SET v_err = CONCAT('Agent code ', v_agcode, ' is already used by another agent.');
        END IF;
        IF v_err IS NOT NULL THEN
            SELECT 'ERROR' AS Status, v_err AS Message;
            LEAVE main;
        END IF;

        START TRANSACTION;
        IF v_id > 0 THEN
            SET v_old = (SELECT agcode FROM scheme_agents WHERE agent_id = v_id);
            UPDATE scheme_agents SET
                agcode = v_agcode, agent_name = v_name, mobile_number = v_mobile,
                alternate_mobile = TRIM(IFNULL(JSON_VALUE(p_data, '$.alternate_mobile'), '')),
                email = TRIM(IFNULL(JSON_VALUE(p_data, '$.email'), '')),
                address = TRIM(IFNULL(JSON_VALUE(p_data, '$.address'), '')),
                address1 = TRIM(IFNULL(JSON_VALUE(p_data, '$.address1'), '')),
                address2 = TRIM(IFNULL(JSON_VALUE(p_data, '$.address2'), '')),
                address3 = TRIM(IFNULL(JSON_VALUE(p_data, '$.address3'), '')),
                pin = TRIM(IFNULL(JSON_VALUE(p_data, '$.pin'), '')),
                post = TRIM(IFNULL(JSON_VALUE(p_data, '$.post'), '')),
                district = TRIM(IFNULL(JSON_VALUE(p_data, '$.district'), '')),
                state = TRIM(IFNULL(JSON_VALUE(p_data, '$.state'), '')),
                dob = v_dob, doj = v_doj,
                photo_base64 = NULLIF(JSON_VALUE(p_data, '$.photo_base64'), ''),
                photo_path = IFNULL(JSON_VALUE(p_data, '$.photo_path'), ''),
                commission_pct = IFNULL(NULLIF(JSON_VALUE(p_data, '$.commission_pct'), ''), 0),
                status = IFNULL(NULLIF(TRIM(JSON_VALUE(p_data, '$.status')), ''), 'Active'),
                branch = TRIM(IFNULL(JSON_VALUE(p_data, '$.branch'), ''))
            WHERE agent_id = v_id;
            -- The accounts the agent brought in, and the collections, follow a change of code or name.
            UPDATE scheme_cart SET agcode = v_agcode, agent_name = v_name WHERE agcode = v_old;
            UPDATE scheme_payments SET agcode = v_agcode, agent_name = v_name WHERE agcode = v_old;
        ELSE
            INSERT INTO scheme_agents (agcode, agent_name, mobile_number, alternate_mobile, email, address,
                                       address1, address2, address3, pin, post, district, state, dob, doj,
                                       photo_base64, photo_path, commission_pct, status, branch)
            VALUES (v_agcode, v_name, v_mobile,
                    TRIM(IFNULL(JSON_VALUE(p_data, '$.alternate_mobile'), '')),
                    TRIM(IFNULL(JSON_VALUE(p_data, '$.email'), '')),
                    TRIM(IFNULL(JSON_VALUE(p_data, '$.address'), '')),
                    TRIM(IFNULL(JSON_VALUE(p_data, '$.address1'), '')),
                    TRIM(IFNULL(JSON_VALUE(p_data, '$.address2'), '')),
                    TRIM(IFNULL(JSON_VALUE(p_data, '$.address3'), '')),
                    TRIM(IFNULL(JSON_VALUE(p_data, '$.pin'), '')),
                    TRIM(IFNULL(JSON_VALUE(p_data, '$.post'), '')),
                    TRIM(IFNULL(JSON_VALUE(p_data, '$.district'), '')),
                    TRIM(IFNULL(JSON_VALUE(p_data, '$.state'), '')),
                    v_dob, v_doj,
                    NULLIF(JSON_VALUE(p_data, '$.photo_base64'), ''),
                    IFNULL(JSON_VALUE(p_data, '$.photo_path'), ''),
                    IFNULL(NULLIF(JSON_VALUE(p_data, '$.commission_pct'), ''), 0),
                    IFNULL(NULLIF(TRIM(JSON_VALUE(p_data, '$.status')), ''), 'Active'),
                    TRIM(IFNULL(JSON_VALUE(p_data, '$.branch'), '')));
        END IF;
        COMMIT;
        SELECT 'SUCCESS' AS Status, 'Agent saved successfully.' AS Message;
        LEAVE main;
    END IF;

    IF v_op = 'GET_AGENT_CUSTOMERS' THEN
        SELECT c.cart_id, c.schno, c.chitno, c.egcode, cl.customer_name, cl.mobile_number, c.scheme_name,
               c.monthly_emi, c.total_installments, c.paid_installments, c.total_paid_amount,
               c.gold_weight_accumulated, c.agcode, c.agent_name, c.status, c.join_date, c.maturity_date
        FROM scheme_cart c
        JOIN scheme_clients cl ON cl.client_id = c.client_id
        WHERE c.agcode = v_agcode
        ORDER BY c.join_date DESC, c.cart_id DESC;
        LEAVE main;
    END IF;

    -- =========================================================================================
    -- Clients
    -- =========================================================================================
    IF v_op = 'SEARCH_CUSTOMERS' THEN
        SELECT client_id, egcode, customer_name, mobile_number, alternate_mobile, email, pan_number,
               aadhaar_number, address1, address2, address3, address1 AS address_line1,
               address2 AS address_line2, post, district, city, city AS location,
               COALESCE(NULLIF(city, ''), district) AS city_info, state, pin, pin AS pincode, dob
        FROM scheme_clients
        WHERE v_kw = ''
           OR egcode LIKE CONCAT('%', v_kw, '%')
           OR customer_name LIKE CONCAT('%', v_kw, '%')
           OR mobile_number LIKE CONCAT('%', v_kw, '%')
           OR alternate_mobile LIKE CONCAT('%', v_kw, '%')
        ORDER BY customer_name, client_id;
        LEAVE main;
    END IF;

    IF v_op = 'LOOKUP_CUSTOMER' THEN
        SET v_mobile = TRIM(IFNULL(JSON_VALUE(p_data, '$.mobile_number'), ''));
        SELECT client_id, egcode, customer_name, mobile_number, alternate_mobile, email, pan_number,
               aadhaar_number, address1, address2, address3, address1 AS address_line1,
               address2 AS address_line2, post, district, city, city AS location, state, pin, pin AS pincode
        FROM scheme_clients
        WHERE v_mobile <> '' AND (mobile_number = v_mobile OR alternate_mobile = v_mobile)
        ORDER BY (mobile_number = v_mobile) DESC, client_id;
        LEAVE main;
    END IF;

    IF v_op = 'UPDATE_CUSTOMER_PROFILE' THEN
        -- Saves the profile under its egcode: an unknown code is a new client. The caller counts
        -- any returned row as success, so a refusal is an error.
        SET v_name = TRIM(IFNULL(JSON_VALUE(p_data, '$.customer_name'), ''));
        SET v_mobile = TRIM(IFNULL(JSON_VALUE(p_data, '$.mobile_number'), ''));
        SET v_dob = IF(IFNULL(JSON_VALUE(p_data, '$.dob'), '') REGEXP '^[0-9]{4}-[0-9]{2}-[0-9]{2}$', JSON_VALUE(p_data, '$.dob'), NULL);
        IF v_egcode = '' THEN
            SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Client code is required.';
        END IF;
        IF v_name = '' THEN
            SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Customer Name is required.';
        END IF;
        IF v_mobile = '' THEN
            SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Mobile Number is required.';
        END IF;
        INSERT INTO scheme_clients (egcode, customer_name, mobile_number, alternate_mobile, email, pan_number,
                                    aadhaar_number, address1, address2, address3, post, district, city,
                                    state, pin, dob)
        VALUES (v_egcode, v_name, v_mobile,
                TRIM(IFNULL(JSON_VALUE(p_data, '$.alternate_mobile'), '')),
                TRIM(IFNULL(JSON_VALUE(p_data, '$.email'), '')),
                UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.pan_number'), ''))),
                TRIM(IFNULL(JSON_VALUE(p_data, '$.aadhaar_number'), '')),
                TRIM(COALESCE(NULLIF(JSON_VALUE(p_data, '$.address1'), ''), JSON_VALUE(p_data, '$.address_line1'), '')),
                TRIM(COALESCE(NULLIF(JSON_VALUE(p_data, '$.address2'), ''), JSON_VALUE(p_data, '$.address_line2'), '')),
                TRIM(IFNULL(JSON_VALUE(p_data, '$.address3'), '')),
                TRIM(IFNULL(JSON_VALUE(p_data, '$.post'), '')),
                TRIM(IFNULL(JSON_VALUE(p_data, '$.district'), '')),
                TRIM(IFNULL(JSON_VALUE(p_data, '$.city'), '')),
                TRIM(IFNULL(JSON_VALUE(p_data, '$.state'), '')),
                TRIM(COALESCE(NULLIF(JSON_VALUE(p_data, '$.pin'), ''), JSON_VALUE(p_data, '$.pincode'), '')),
                v_dob)
        ON DUPLICATE KEY UPDATE
            customer_name = VALUES(customer_name), mobile_number = VALUES(mobile_number),
            alternate_mobile = VALUES(alternate_mobile), email = VALUES(email), pan_number = VALUES(pan_number),
            aadhaar_number = VALUES(aadhaar_number), address1 = VALUES(address1), address2 = VALUES(address2),
            address3 = VALUES(address3), post = VALUES(post), district = VALUES(district), city = VALUES(city),
            state = VALUES(state), pin = VALUES(pin), dob = VALUES(dob);
        SELECT 'SUCCESS' AS Status, 'Client profile saved.' AS Message, client_id, egcode
        FROM scheme_clients WHERE egcode = v_egcode;
        LEAVE main;
    END IF;

    -- =========================================================================================
    -- Scheme accounts (carts) and their collections, read side
    -- =========================================================================================
    IF v_op = 'SEARCH_SCHEMES' THEN
        -- The keyword is a client code, account / card number, or part of a mobile number or name.
        SET v_scheme = TRIM(IFNULL(JSON_VALUE(p_data, '$.scheme_name'), ''));
        SET v_status = TRIM(IFNULL(JSON_VALUE(p_data, '$.status'), ''));
        SELECT c.cart_id, c.schno, c.chitno, c.egcode, cl.customer_name, cl.mobile_number, c.scheme_name,
               c.monthly_emi, c.total_installments, c.paid_installments, c.total_paid_amount,
               c.gold_weight_accumulated, c.agcode, c.agent_name, c.nominee_name, c.nominee_relation,
               c.nominee_mobile, c.status, c.branch, c.location, c.join_date, c.maturity_date
        FROM scheme_cart c
        JOIN scheme_clients cl ON cl.client_id = c.client_id
        WHERE (v_kw = '' OR c.egcode = v_kw OR c.schno = v_kw OR c.chitno = v_kw
               OR cl.mobile_number LIKE CONCAT('%', v_kw, '%') OR cl.customer_name LIKE CONCAT('%', v_kw, '%'))
          AND (v_branch = '' OR c.branch = v_branch)
          AND (v_scheme = '' OR c.scheme_name = v_scheme)
          AND (v_status = '' OR c.status = v_status)
        ORDER BY c.join_date DESC, c.cart_id DESC;
        LEAVE main;
    END IF;

    IF v_op IN ('LOOKUP_CART', 'VALIDATE_CART', 'GET_SCHEME_DETAILS') THEN
        IF v_op = 'LOOKUP_CART' THEN
            SET v_schno = UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.search'), '')));
        END IF;
        SET v_cart_id = (SELECT cart_id FROM scheme_cart
                         WHERE v_schno <> '' AND (schno = v_schno OR chitno = v_schno)
                         ORDER BY (schno = v_schno) DESC, cart_id LIMIT 1);

        IF v_op = 'LOOKUP_CART' THEN
            -- The account with its scheme's EMI rules and the installments paid this month.
            SELECT c.schno, c.chitno, cl.customer_name, cl.mobile_number, c.scheme_name, c.monthly_emi,
                   c.status, c.paid_installments, c.total_installments, c.agent_name,
                   d.fixemi AS Fix_emi, d.emi_min, d.emi_max, d.emi_var, d.Max_Insts, d.max_mntly_insts,
                   (SELECT COUNT(*) FROM scheme_payments p
                    WHERE p.cart_id = c.cart_id AND p.payment_date >= DATE_FORMAT(CURDATE(), '%Y-%m-01')) AS monthly_paid_count
            FROM scheme_cart c
            JOIN scheme_clients cl ON cl.client_id = c.client_id
            LEFT JOIN scheme_set_name d ON d.scheme = c.scheme_name
            WHERE c.cart_id = v_cart_id;
        ELSEIF v_op = 'VALIDATE_CART' THEN
            SELECT c.cart_id, c.schno, c.chitno, c.egcode, cl.customer_name, cl.mobile_number, c.scheme_name,
                   c.monthly_emi, c.total_installments, c.paid_installments, c.total_paid_amount, c.agcode,
                   c.agent_name, c.status, c.join_date, c.maturity_date, cl.pan_number, cl.aadhaar_number,
                   cl.address1, cl.address2, cl.address1 AS address_line1, cl.address2 AS address_line2,
                   cl.city AS location, cl.city, cl.state, cl.pin, cl.pin AS pincode
            FROM scheme_cart c
            JOIN scheme_clients cl ON cl.client_id = c.client_id
            WHERE c.cart_id = v_cart_id;
        ELSE
            -- Three tables in order: the account, its client, its payments.
            SELECT c.cart_id, c.schno, c.chitno, c.egcode, cl.customer_name, cl.mobile_number, c.scheme_name,
                   c.monthly_emi, c.total_installments, c.paid_installments, c.total_paid_amount,
                   c.gold_weight_accumulated, c.agcode, c.agent_name, c.nominee_name, c.nominee_relation,
                   c.nominee_mobile, c.status, c.branch, c.location, c.created_by, c.join_date, c.maturity_date
            FROM scheme_cart c
            JOIN scheme_clients cl ON cl.client_id = c.client_id
            WHERE c.cart_id = v_cart_id;
            SELECT cl.client_id, cl.egcode, cl.customer_name, cl.mobile_number, cl.alternate_mobile, cl.email,
                   cl.pan_number, cl.aadhaar_number, cl.address1, cl.address2, cl.address3,
                   cl.address1 AS address_line1, cl.address2 AS address_line2, cl.post, cl.district,
                   cl.city, cl.city AS location, cl.state, cl.pin, cl.pin AS pincode
            FROM scheme_clients cl
            JOIN scheme_cart c ON c.client_id = cl.client_id
            WHERE c.cart_id = v_cart_id;
            SELECT payment_id, receipt_no, schno, egcode, customer_name, installment_no, emi_amount,
                   gold_weight, payment_mode, payment_date, agcode, agent_name, remarks, branch, location,
                   collected_by
            FROM scheme_payments
            WHERE cart_id = v_cart_id
            ORDER BY installment_no, payment_id;
        END IF;
        LEAVE main;
    END IF;

    IF v_op = 'UPDATE_NOMINEE_DETAILS' THEN
        IF NOT EXISTS (SELECT 1 FROM scheme_cart WHERE schno = v_schno) THEN
            SET v_err = CONCAT('Scheme account [', v_schno, '] not found.');
            SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_err;
        END IF;
        UPDATE scheme_cart SET
            nominee_name = TRIM(IFNULL(JSON_VALUE(p_data, '$.nominee_name'), '')),
            nominee_relation = TRIM(IFNULL(JSON_VALUE(p_data, '$.nominee_relation'), '')),
            nominee_mobile = TRIM(IFNULL(JSON_VALUE(p_data, '$.nominee_mobile'), ''))
        WHERE schno = v_schno;
        SELECT 'SUCCESS' AS Status, 'Nominee details updated.' AS Message;
        LEAVE main;
    END IF;

    IF v_op = 'GET_PAYMENT_HISTORY' THEN
        SET v_from = IF(IFNULL(JSON_VALUE(p_data, '$.from_date'), '') REGEXP '^[0-9]{4}-[0-9]{2}-[0-9]{2}$', JSON_VALUE(p_data, '$.from_date'), NULL);
        SET v_to = IF(IFNULL(JSON_VALUE(p_data, '$.to_date'), '') REGEXP '^[0-9]{4}-[0-9]{2}-[0-9]{2}$', JSON_VALUE(p_data, '$.to_date'), NULL);
        SET v_mode = TRIM(IFNULL(JSON_VALUE(p_data, '$.payment_mode'), ''));
        SELECT payment_id, receipt_no, schno, egcode, customer_name, installment_no, emi_amount, gold_weight,
               payment_mode, payment_date, agcode, agent_name, remarks, branch, location, collected_by
        FROM scheme_payments
        WHERE (v_from IS NULL OR payment_date >= v_from)
          AND (v_to IS NULL OR payment_date < v_to + INTERVAL 1 DAY)
          AND (v_branch = '' OR branch = v_branch)
          AND (v_agcode = '' OR agcode = v_agcode)
          AND (v_schno = '' OR schno = v_schno OR chitno = v_schno)
          AND (v_mode = '' OR payment_mode = v_mode)
        ORDER BY payment_date, payment_id;
        LEAVE main;
    END IF;

    IF v_op = 'GET_DASHBOARD_STATS' THEN
        -- today_pending_emis: active accounts of the branch not yet paid this month whose EMI day
        -- (the scheme's emidate) has come.
        SELECT
            (SELECT COUNT(*) FROM scheme_cart
             WHERE status = 'Active' AND (v_branch = '' OR branch = v_branch)) AS total_active_accounts,
            (SELECT COUNT(*) FROM scheme_cart
             WHERE status = 'Matured' AND (v_branch = '' OR branch = v_branch)) AS matured_schemes_count,
            IF(v_branch = '', (SELECT COUNT(*) FROM scheme_clients),
               (SELECT COUNT(DISTINCT client_id) FROM scheme_cart WHERE branch = v_branch)) AS total_customers,
            (SELECT COUNT(*) FROM scheme_agents WHERE v_branch = '' OR branch = v_branch) AS total_agents,
            (SELECT IFNULL(SUM(emi_amount), 0) FROM scheme_payments
             WHERE payment_date >= CURDATE() AND payment_date < CURDATE() + INTERVAL 1 DAY
               AND (v_branch = '' OR branch = v_branch)) AS today_collection,
            (SELECT IFNULL(SUM(emi_amount), 0) FROM scheme_payments
             WHERE payment_date >= DATE_FORMAT(CURDATE(), '%Y-%m-01') AND (v_branch = '' OR branch = v_branch)) AS month_collection,
            (SELECT IFNULL(SUM(emi_amount), 0) FROM scheme_payments
             WHERE v_branch = '' OR branch = v_branch) AS total_collection,
            (SELECT COUNT(*) FROM scheme_cart c
             LEFT JOIN scheme_set_name d ON d.scheme = c.scheme_name
             WHERE c.status = 'Active' AND c.paid_installments < c.total_installments
               AND (v_branch = '' OR c.branch = v_branch)
               AND DAY(CURDATE()) >= IFNULL(d.emidate, 10)
               AND NOT EXISTS (SELECT 1 FROM scheme_payments p
                               WHERE p.cart_id = c.cart_id AND p.payment_date >= DATE_FORMAT(CURDATE(), '%Y-%m-01'))) AS today_pending_emis;
        LEAVE main;
    END IF;

    -- =========================================================================================
    -- Scheme definitions (scheme_set_name)
    -- =========================================================================================
    IF v_op = 'GET_SCHEME_DEFINITIONS' THEN
        SELECT slno, scheme, agent, prefix, emidate, exdays, duration, emi_min, emi_var, emi_max, fine,
               fine_mode, bra_mode, bra_act, cnt_act, fixemi, fixemi AS Fix_emi, Max_Insts, max_mntly_insts,
               womode, bra_scr, bra_fro, state
        FROM scheme_set_name
        ORDER BY slno;
        LEAVE main;
    END IF;

    IF v_op = 'SAVE_SCHEME_DEFINITION' THEN
        SET v_slno = IFNULL(NULLIF(JSON_VALUE(p_data, '$.slno'), ''), 0);
        SET v_scheme = UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.scheme'), '')));
        SET v_prefix = UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.prefix'), '')));
        IF v_scheme = '' THEN
            SET v_err = 'Scheme Name is required.';
        ELSEIF v_slno > 0 AND NOT EXISTS (SELECT 1 FROM scheme_set_name WHERE slno = v_slno) THEN
            SET v_err = 'Scheme definition not found.';
        ELSEIF EXISTS (SELECT 1 FROM scheme_set_name WHERE scheme = v_scheme AND slno <> v_slno) THEN
            SET v_err = CONCAT('Scheme ''', v_scheme, ''' already exists.');
        ELSEIF v_prefix <> '' AND EXISTS (SELECT 1 FROM scheme_set_name WHERE prefix = v_prefix AND slno <> v_slno) THEN
            SET v_err = CONCAT('Prefix ', v_prefix, ' is already used by scheme ''',
                               (SELECT scheme FROM scheme_set_name WHERE prefix = v_prefix AND slno <> v_slno LIMIT 1), '''.');
        END IF;
        IF v_err IS NOT NULL THEN
            SELECT 'ERROR' AS Status, v_err AS Message;
            LEAVE main;
        END IF;

        START TRANSACTION;
        IF v_slno > 0 THEN
            SET v_old = (SELECT scheme FROM scheme_set_name WHERE slno = v_slno);
            UPDATE scheme_set_name SET
                scheme = v_scheme,
                agent = IFNULL(NULLIF(JSON_VALUE(p_data, '$.agent'), ''), 'NO'),
                prefix = v_prefix,
                emidate = IFNULL(NULLIF(JSON_VALUE(p_data, '$.emidate'), ''), 10),
                exdays = IFNULL(NULLIF(JSON_VALUE(p_data, '$.exdays'), ''), 5),
                duration = IFNULL(NULLIF(JSON_VALUE(p_data, '$.duration'), ''), 11),
                emi_min = IFNULL(NULLIF(JSON_VALUE(p_data, '$.emi_min'), ''), 500),
                emi_var = IFNULL(NULLIF(JSON_VALUE(p_data, '$.emi_var'), ''), 100),
                emi_max = IFNULL(NULLIF(JSON_VALUE(p_data, '$.emi_max'), ''), 100000),
                fine = IFNULL(NULLIF(JSON_VALUE(p_data, '$.fine'), ''), 0),
                fine_mode = IFNULL(NULLIF(JSON_VALUE(p_data, '$.fine_mode'), ''), 'PER'),
                bra_mode = IFNULL(NULLIF(JSON_VALUE(p_data, '$.bra_mode'), ''), 'YES'),
                bra_act = IFNULL(NULLIF(JSON_VALUE(p_data, '$.bra_act'), ''), 'NO'),
                cnt_act = IFNULL(NULLIF(JSON_VALUE(p_data, '$.cnt_act'), ''), 'NO'),
                fixemi = COALESCE(NULLIF(JSON_VALUE(p_data, '$.fixemi'), ''), NULLIF(JSON_VALUE(p_data, '$.Fix_emi'), ''), 'YES'),
                Max_Insts = IFNULL(NULLIF(JSON_VALUE(p_data, '$.Max_Insts'), ''), 0),
                max_mntly_insts = IFNULL(NULLIF(JSON_VALUE(p_data, '$.max_mntly_insts'), ''), 0),
                womode = IFNULL(NULLIF(JSON_VALUE(p_data, '$.womode'), ''), 'NO'),
                bra_scr = IFNULL(NULLIF(JSON_VALUE(p_data, '$.bra_scr'), ''), 0),
                bra_fro = IFNULL(NULLIF(JSON_VALUE(p_data, '$.bra_fro'), ''), 0),
                state = IFNULL(NULLIF(JSON_VALUE(p_data, '$.state'), ''), 'KERALA')
            WHERE slno = v_slno;
            -- Accounts hold the scheme by name, so they follow a rename.
            IF v_old <> v_scheme THEN
                UPDATE scheme_cart SET scheme_name = v_scheme WHERE scheme_name = v_old;
            END IF;
        ELSE
            INSERT INTO scheme_set_name (scheme, agent, prefix, emidate, exdays, duration, emi_min, emi_var, emi_max,
                                         fine, fine_mode, bra_mode, bra_act, cnt_act, fixemi, Max_Insts,
                                         max_mntly_insts, womode, bra_scr, bra_fro, state)
            VALUES (v_scheme,
                    IFNULL(NULLIF(JSON_VALUE(p_data, '$.agent'), ''), 'NO'),
                    v_prefix,
                    IFNULL(NULLIF(JSON_VALUE(p_data, '$.emidate'), ''), 10),
                    IFNULL(NULLIF(JSON_VALUE(p_data, '$.exdays'), ''), 5),
                    IFNULL(NULLIF(JSON_VALUE(p_data, '$.duration'), ''), 11),
                    IFNULL(NULLIF(JSON_VALUE(p_data, '$.emi_min'), ''), 500),
                    IFNULL(NULLIF(JSON_VALUE(p_data, '$.emi_var'), ''), 100),
                    IFNULL(NULLIF(JSON_VALUE(p_data, '$.emi_max'), ''), 100000),
                    IFNULL(NULLIF(JSON_VALUE(p_data, '$.fine'), ''), 0),
                    IFNULL(NULLIF(JSON_VALUE(p_data, '$.fine_mode'), ''), 'PER'),
                    IFNULL(NULLIF(JSON_VALUE(p_data, '$.bra_mode'), ''), 'YES'),
                    IFNULL(NULLIF(JSON_VALUE(p_data, '$.bra_act'), ''), 'NO'),
                    IFNULL(NULLIF(JSON_VALUE(p_data, '$.cnt_act'), ''), 'NO'),
                    COALESCE(NULLIF(JSON_VALUE(p_data, '$.fixemi'), ''), NULLIF(JSON_VALUE(p_data, '$.Fix_emi'), ''), 'YES'),
                    IFNULL(NULLIF(JSON_VALUE(p_data, '$.Max_Insts'), ''), 0),
                    IFNULL(NULLIF(JSON_VALUE(p_data, '$.max_mntly_insts'), ''), 0),
                    IFNULL(NULLIF(JSON_VALUE(p_data, '$.womode'), ''), 'NO'),
                    IFNULL(NULLIF(JSON_VALUE(p_data, '$.bra_scr'), ''), 0),
                    IFNULL(NULLIF(JSON_VALUE(p_data, '$.bra_fro'), ''), 0),
                    IFNULL(NULLIF(JSON_VALUE(p_data, '$.state'), ''), 'KERALA'));
        END IF;
        COMMIT;
        SELECT 'SUCCESS' AS Status, 'Saved successfully' AS Message;
        LEAVE main;
    END IF;

    IF v_op = 'DELETE_SCHEME_DEFINITION' THEN
        -- The caller reads only an error, so a scheme still held by a client account is refused
        -- with one.
        SET v_slno = IFNULL(NULLIF(JSON_VALUE(p_data, '$.slno'), ''), 0);
        SET v_scheme = IF(v_slno > 0, (SELECT scheme FROM scheme_set_name WHERE slno = v_slno),
                          TRIM(IFNULL(JSON_VALUE(p_data, '$.scheme'), '')));
        SET v_n = (SELECT COUNT(*) FROM scheme_cart WHERE scheme_name = v_scheme);
        IF v_n > 0 THEN
            SET v_err = CONCAT('Scheme ''', v_scheme, ''' cannot be deleted: ', v_n, ' client account(s) hold it.');
            SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_err;
        END IF;
        IF v_slno > 0 THEN
            DELETE FROM scheme_set_name WHERE slno = v_slno;
        ELSE
            DELETE FROM scheme_set_name WHERE scheme = v_scheme;
        END IF;
        SELECT 'SUCCESS' AS Status, 'Deleted successfully' AS Message;
        LEAVE main;
    END IF;

    -- =========================================================================================
    -- Branch scheme-number ranges (branch_scheme_code)
    -- =========================================================================================
    IF v_op = 'GET_BRANCH_SCHEME_CODES' THEN
        SELECT slno, branch, prefix, stno, edno, current_no, GREATEST(edno - current_no + 1, 0) AS remaining_count
        FROM branch_scheme_code
        ORDER BY branch, slno;
        LEAVE main;
    END IF;

    IF v_op = 'SAVE_BRANCH_SCHEME_CODE' THEN
        SET v_slno = IFNULL(NULLIF(JSON_VALUE(p_data, '$.slno'), ''), 0);
        SET v_branch = UPPER(v_branch);
        SET v_prefix = UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.prefix'), '')));
        SET v_bc_stno = IFNULL(NULLIF(JSON_VALUE(p_data, '$.stno'), ''), 0);
        SET v_bc_edno = IFNULL(NULLIF(JSON_VALUE(p_data, '$.edno'), ''), 0);
        SET v_bc_no = IFNULL(NULLIF(JSON_VALUE(p_data, '$.current_no'), ''), v_bc_stno);
        IF v_branch = '' THEN
            SET v_err = 'Branch name is required.';
        ELSEIF v_prefix = '' THEN
            SET v_err = 'Branch Scheme Code is required.';
        ELSEIF v_bc_edno < v_bc_stno THEN
            SET v_err = 'End Number (EDNO) must be greater than or equal to Start Number (STNO).';
        ELSEIF v_slno > 0 AND NOT EXISTS (SELECT 1 FROM branch_scheme_code WHERE slno = v_slno) THEN
            SET v_err = 'Branch allocation not found.';
        ELSEIF EXISTS (SELECT 1 FROM branch_scheme_code WHERE prefix = v_prefix AND slno <> v_slno) THEN
            SET v_err = CONCAT('Branch Scheme Code ', v_prefix, ' is already allocated to branch ',
                               (SELECT branch FROM branch_scheme_code WHERE prefix = v_prefix AND slno <> v_slno LIMIT 1), '.');
        END IF;
        IF v_err IS NOT NULL THEN
            SELECT 'ERROR' AS Status, v_err AS Message;
            LEAVE main;
        END IF;
        IF v_slno > 0 THEN
            UPDATE branch_scheme_code
            SET branch = v_branch, prefix = v_prefix, stno = v_bc_stno, edno = v_bc_edno, current_no = v_bc_no
            WHERE slno = v_slno;
        ELSE
            INSERT INTO branch_scheme_code (branch, prefix, stno, edno, current_no)
            VALUES (v_branch, v_prefix, v_bc_stno, v_bc_edno, v_bc_no);
        END IF;
        SELECT 'SUCCESS' AS Status, 'Saved successfully' AS Message;
        LEAVE main;
    END IF;

    IF v_op = 'DELETE_BRANCH_SCHEME_CODE' THEN
        SET v_slno = IFNULL(NULLIF(JSON_VALUE(p_data, '$.slno'), ''), 0);
        IF v_slno > 0 THEN
            DELETE FROM branch_scheme_code WHERE slno = v_slno;
        ELSE
            DELETE FROM branch_scheme_code WHERE branch = v_branch;
        END IF;
        SELECT 'SUCCESS' AS Status, 'Deleted successfully' AS Message;
        LEAVE main;
    END IF;

    IF v_op = 'REALLOCATE_BRANCH_SCHEME_CODE' THEN
        -- The next block follows the current one with the same size; numbering goes on from its
        -- start.
        SET v_slno = IFNULL(NULLIF(JSON_VALUE(p_data, '$.slno'), ''), 0);
        START TRANSACTION;
        SET v_bc_slno = (SELECT slno FROM branch_scheme_code
                         WHERE (v_slno > 0 AND slno = v_slno) OR (v_slno <= 0 AND branch = v_branch)
                         ORDER BY slno LIMIT 1);
        IF v_bc_slno IS NULL THEN
            ROLLBACK;
            SELECT 'ERROR' AS Status, 'Branch allocation not found.' AS Message;
            LEAVE main;
        END IF;
        SELECT stno, edno INTO v_bc_stno, v_bc_edno FROM branch_scheme_code WHERE slno = v_bc_slno FOR UPDATE;
        SET v_n = v_bc_edno - v_bc_stno + 1;
        UPDATE branch_scheme_code
        SET stno = v_bc_edno + 1, edno = v_bc_edno + v_n, current_no = v_bc_edno + 1
        WHERE slno = v_bc_slno;
        COMMIT;
        SELECT 'SUCCESS' AS Status, 'Branch scheme code reallocated successfully.' AS Message,
               slno, branch, prefix, stno, edno, current_no, GREATEST(edno - current_no + 1, 0) AS remaining_count
        FROM branch_scheme_code WHERE slno = v_bc_slno;
        LEAVE main;
    END IF;

    -- =========================================================================================
    -- Point-of-sale scheme trials (SCHEME_TRIAL)
    -- =========================================================================================
    IF v_op IN ('SAVE_SCHEME_TRIAL', 'LOAD_SCHEME_TRIAL', 'DELETE_SCHEME_TRIAL', 'CONFIRM_SCHEME_TRIAL') THEN
        SET v_id = IFNULL(NULLIF(JSON_VALUE(p_data, '$.Tid'), ''), 0);
        IF v_op = 'SAVE_SCHEME_TRIAL' THEN
            IF v_id <= 0 THEN
                SELECT 'ERROR' AS Status, 'Trial id is required.' AS Message;
                LEAVE main;
            END IF;
            IF EXISTS (SELECT 1 FROM SCHEME_TRIAL WHERE Tid = v_id AND IsConfirmed = 1) THEN
                SELECT 'ERROR' AS Status, CONCAT('Scheme trial ', v_id, ' is already confirmed.') AS Message;
                LEAVE main;
            END IF;
            START TRANSACTION;
            INSERT INTO SCHEME_TRIAL (Tid, Branch, CreatedBy, Sman, SmanCode, SmanName, AgentCode, AgentName)
            VALUES (v_id,
                    IFNULL(JSON_VALUE(p_data, '$.Branch'), ''),
                    IFNULL(JSON_VALUE(p_data, '$.CreatedBy'), ''),
                    IFNULL(JSON_VALUE(p_data, '$.Sman'), ''),
                    IFNULL(JSON_VALUE(p_data, '$.SmanCode'), ''),
                    IFNULL(JSON_VALUE(p_data, '$.SmanName'), ''),
                    IFNULL(JSON_VALUE(p_data, '$.AgentCode'), ''),
                    IFNULL(JSON_VALUE(p_data, '$.AgentName'), ''))
            ON DUPLICATE KEY UPDATE
                Branch = VALUES(Branch), CreatedBy = VALUES(CreatedBy), Sman = VALUES(Sman),
                SmanCode = VALUES(SmanCode), SmanName = VALUES(SmanName), AgentCode = VALUES(AgentCode),
                AgentName = VALUES(AgentName), UpdatedAt = NOW();
            -- The batch is saved whole each time: its rows replace the ones stored before.
            DELETE FROM SCHEME_TRIAL_ITEMS WHERE Tid = v_id;
            INSERT INTO SCHEME_TRIAL_ITEMS (Tid, Sl, IsNewJoin, Schno, Chitno, Name, Mobile, EgCode, SchemeName,
                                            InstNo, Emi, PaymentMode, PaymentDetails, TransactionId, Sman,
                                            SmanName, AgentCode, AgentName)
            SELECT v_id, IFNULL(jt.Sl, 0), IF(IFNULL(jt.IsNewJoin, '0') IN ('1', 'true'), 1, 0),
                   IFNULL(jt.Schno, ''), IFNULL(jt.Chitno, ''), IFNULL(jt.Name, ''), IFNULL(jt.Mobile, ''),
                   IFNULL(jt.EgCode, ''), IFNULL(jt.SchemeName, ''), IFNULL(NULLIF(jt.InstNo, ''), '1'),
                   IFNULL(jt.Emi, 0), IFNULL(NULLIF(jt.PaymentMode, ''), 'CASH'), IFNULL(jt.PaymentDetails, ''),
                   IFNULL(jt.TransactionId, ''), IFNULL(jt.Sman, ''), IFNULL(jt.SmanName, ''),
                   IFNULL(jt.AgentCode, ''), IFNULL(jt.AgentName, '')
            FROM JSON_TABLE(IFNULL(JSON_EXTRACT(p_data, '$.Items'), '[]'), '$[*]' COLUMNS (
                     Sl             INT           PATH '$.Sl',
                     IsNewJoin      VARCHAR(10)   PATH '$.IsNewJoin',
                     Schno          VARCHAR(50)   PATH '$.Schno',
                     Chitno         VARCHAR(50)   PATH '$.Chitno',
                     Name           VARCHAR(200)  PATH '$.Name',
                     Mobile         VARCHAR(20)   PATH '$.Mobile',
                     EgCode         VARCHAR(30)   PATH '$.EgCode',
                     SchemeName     VARCHAR(100)  PATH '$.SchemeName',
                     InstNo         VARCHAR(20)   PATH '$.InstNo',
                     Emi            DECIMAL(14,2) PATH '$.Emi',
                     PaymentMode    VARCHAR(30)   PATH '$.PaymentMode',
                     PaymentDetails VARCHAR(200)  PATH '$.PaymentDetails',
                     TransactionId  VARCHAR(100)  PATH '$.TransactionId',
                     Sman           VARCHAR(150)  PATH '$.Sman',
                     SmanName       VARCHAR(150)  PATH '$.SmanName',
                     AgentCode      VARCHAR(30)   PATH '$.AgentCode',
                     AgentName      VARCHAR(150)  PATH '$.AgentName')) jt;
            COMMIT;
            SELECT 'SUCCESS' AS Status, 'Scheme trial saved.' AS Message, v_id AS Tid;
        ELSEIF v_op = 'LOAD_SCHEME_TRIAL' THEN
            -- Only a trial still open: a confirmed one has become joins and collections.
            SELECT i.Sl, i.IsNewJoin, i.Schno, i.Chitno, i.Name, i.Mobile, i.EgCode, i.SchemeName, i.InstNo, i.Emi,
                   i.PaymentMode, i.PaymentDetails, i.TransactionId, i.Sman, i.AgentName
            FROM SCHEME_TRIAL_ITEMS i
            JOIN SCHEME_TRIAL t ON t.Tid = i.Tid AND t.IsConfirmed = 0
            WHERE i.Tid = v_id
            ORDER BY i.Sl, i.Id;
        ELSEIF v_op = 'CONFIRM_SCHEME_TRIAL' THEN
            -- Its joins and collections are saved by now (QUICK_JOIN / COLLECT_EMI); the trial is
            -- kept, closed, so its number is not given out again.
            UPDATE SCHEME_TRIAL SET IsConfirmed = 1, ConfirmedAt = NOW() WHERE Tid = v_id AND IsConfirmed = 0;
            SELECT 'SUCCESS' AS Status, 'Scheme trial confirmed.' AS Message;
        ELSE
            -- A discarded trial goes; a confirmed one stays.
            IF EXISTS (SELECT 1 FROM SCHEME_TRIAL WHERE Tid = v_id AND IsConfirmed = 1) THEN
                SELECT 'ERROR' AS Status, CONCAT('Scheme trial ', v_id, ' is confirmed; it is kept.') AS Message;
                LEAVE main;
            END IF;
            START TRANSACTION;
            DELETE FROM SCHEME_TRIAL_ITEMS WHERE Tid = v_id;
            DELETE FROM SCHEME_TRIAL WHERE Tid = v_id;
            COMMIT;
            SELECT 'SUCCESS' AS Status, 'Scheme trial deleted.' AS Message;
        END IF;
        LEAVE main;
    END IF;

    -- =========================================================================================
    -- Joins, numbering and collections (write side). Several steps are shared:
    --   QUICK_JOIN            = check + client, number from the branch range, new account, collect
    --   GET_NEXT_BRANCH_CODE  = number from the branch range
    --   COLLECT_EMI           = collect (one account)
    --   SAVE_COLLECTION_BATCH = collect (items[])
    -- =========================================================================================
    IF v_op NOT IN ('QUICK_JOIN', 'GET_NEXT_BRANCH_CODE', 'COLLECT_EMI', 'SAVE_COLLECTION_BATCH') THEN
        SET v_err = CONCAT('sp_Schemes: unknown OpMode ''', v_op, '''.');
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_err;
    END IF;

    -- ---- QUICK_JOIN: check, then find or create the client ----------------------------------
    IF v_op = 'QUICK_JOIN' THEN
        SET v_name = TRIM(IFNULL(JSON_VALUE(p_data, '$.customer_name'), ''));
        SET v_mobile = TRIM(IFNULL(JSON_VALUE(p_data, '$.mobile_number'), ''));
        SET v_scheme = TRIM(IFNULL(JSON_VALUE(p_data, '$.scheme_name'), ''));
        SET v_amount = IFNULL(NULLIF(JSON_VALUE(p_data, '$.emi_amount'), ''), 0);
        -- installments paid at joining: "1" or a range "1-4" (one when not sent)
        SET v_inst = TRIM(IFNULL(JSON_VALUE(p_data, '$.installment_no'), ''));
        SET v_count = IF(v_inst REGEXP '^[0-9]+-[0-9]+$',
                         GREATEST(CAST(SUBSTRING_INDEX(v_inst, '-', -1) AS SIGNED) - CAST(SUBSTRING_INDEX(v_inst, '-', 1) AS SIGNED) + 1, 1), 1);
        IF v_name = '' THEN
            SET v_err = 'Customer name is required to join a scheme.';
        ELSEIF v_mobile = '' THEN
            SET v_err = 'Mobile number is required to join a scheme.';
        ELSEIF NOT EXISTS (SELECT 1 FROM scheme_set_name WHERE scheme = v_scheme) THEN
            SET v_err = CONCAT('Scheme ''', v_scheme, ''' is not defined.');
        ELSEIF v_amount <= 0 THEN
            SET v_err = 'EMI amount must be greater than zero.';
        END IF;
        IF v_err IS NOT NULL THEN
            SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_err;
        END IF;
        SELECT scheme, prefix, IF(duration > 0, duration, 11) INTO v_scheme, v_scheme_prefix, v_duration
        FROM scheme_set_name WHERE scheme = v_scheme;

        START TRANSACTION;
        -- The client picked at the counter comes with its egcode; without one, a client with the
        -- same mobile and name is reused, else a new client gets the next EG#### code.
        IF v_egcode <> '' THEN
            SET v_client_id = (SELECT client_id FROM scheme_clients WHERE egcode = v_egcode);
        ELSE
            SET v_client_id = (SELECT client_id FROM scheme_clients
                               WHERE mobile_number = v_mobile AND customer_name = v_name
                               ORDER BY client_id LIMIT 1);
        END IF;
        IF v_client_id IS NULL THEN
            IF v_egcode = '' THEN
                SET v_n = (SELECT IFNULL(MAX(CAST(NULLIF(REGEXP_REPLACE(egcode, '[^0-9]', ''), '') AS UNSIGNED)), 0)
                           FROM scheme_clients) + 1;
                SET v_egcode = CONCAT('EG', IF(v_n >= 10000, v_n, LPAD(v_n, 4, '0')));
            END IF;
            INSERT INTO scheme_clients (egcode, customer_name, mobile_number) VALUES (v_egcode, v_name, v_mobile);
            SET v_client_id = LAST_INSERT_ID();
        ELSE
            SET v_egcode = (SELECT egcode FROM scheme_clients WHERE client_id = v_client_id);
        END IF;
    END IF;

    -- ---- Next account number from the branch's range ----------------------------------------
    IF v_op IN ('QUICK_JOIN', 'GET_NEXT_BRANCH_CODE') THEN
        IF v_op = 'GET_NEXT_BRANCH_CODE' THEN
            SET v_scheme = TRIM(IFNULL(JSON_VALUE(p_data, '$.scheme_name'), ''));
            SET v_scheme_prefix = IFNULL((SELECT prefix FROM scheme_set_name WHERE scheme = v_scheme), '');
            START TRANSACTION;
        END IF;
        -- lock the branch's ranges, then take the first one with numbers left
        SELECT COUNT(*) INTO v_n FROM branch_scheme_code WHERE branch = v_branch FOR UPDATE;
        SET v_bc_slno = (SELECT slno FROM branch_scheme_code
                         WHERE branch = v_branch AND current_no <= edno ORDER BY slno LIMIT 1);
        IF v_n = 0 THEN
            SET v_err = CONCAT('No scheme number range is allocated to branch ', v_branch, '. Set one up in Scheme Settings.');
        ELSEIF v_bc_slno IS NULL THEN
            SET v_err = CONCAT('The scheme numbers allocated to branch ', v_branch, ' are used up. Re-allocate the next block in Scheme Settings.');
        ELSE
            SELECT prefix, current_no, edno INTO v_bc_prefix, v_bc_no, v_bc_edno
            FROM branch_scheme_code WHERE slno = v_bc_slno;
            -- numbers already taken by an account (e.g. after a range was edited back) are skipped
            WHILE v_bc_no <= v_bc_edno
                  AND EXISTS (SELECT 1 FROM scheme_cart WHERE schno = CONCAT(v_bc_prefix, v_scheme_prefix, v_bc_no)) DO
                SET v_bc_no = v_bc_no + 1;
            END WHILE;
            IF v_bc_no > v_bc_edno THEN
                UPDATE branch_scheme_code SET current_no = v_bc_no WHERE slno = v_bc_slno;
                SET v_err = CONCAT('The scheme numbers allocated to branch ', v_branch, ' are used up. Re-allocate the next block in Scheme Settings.');
            ELSE
                UPDATE branch_scheme_code SET current_no = v_bc_no + 1 WHERE slno = v_bc_slno;
                SET v_full_code = CONCAT(v_bc_prefix, v_scheme_prefix, v_bc_no);
                SET v_chitno = CONCAT(v_bc_prefix, v_bc_no);
            END IF;
        END IF;

        IF v_op = 'GET_NEXT_BRANCH_CODE' THEN
            COMMIT;
            IF v_err IS NOT NULL THEN
                SELECT 'ERROR' AS Status, v_err AS Message;
            ELSE
                SELECT 'SUCCESS' AS Status, 'Scheme code assigned.' AS Message,
                       v_full_code AS full_scheme_code, v_bc_no AS assigned_no;
            END IF;
            LEAVE main;
        END IF;
        IF v_err IS NOT NULL THEN
            SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_err;
        END IF;
    END IF;

    -- ---- QUICK_JOIN: open the account; its first payment is collected below -----------------
    IF v_op = 'QUICK_JOIN' THEN
        SET v_schno = v_full_code;
        INSERT INTO scheme_cart (schno, chitno, client_id, egcode, scheme_name, monthly_emi, total_installments,
                                 agcode, agent_name, sman, sman_code, nominee_name, nominee_relation,
                                 nominee_mobile, status, branch, location, created_by, join_date, maturity_date)
        VALUES (v_schno, v_chitno, v_client_id, v_egcode, v_scheme, ROUND(v_amount / v_count, 2), v_duration,
                NULLIF(UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.agent_code'), ''))), ''),
                NULLIF(TRIM(IFNULL(JSON_VALUE(p_data, '$.agent_name'), '')), ''),
                TRIM(IFNULL(JSON_VALUE(p_data, '$.sman'), '')),
                TRIM(IFNULL(JSON_VALUE(p_data, '$.sman_code'), '')),
                NULLIF(TRIM(IFNULL(JSON_VALUE(p_data, '$.nominee_name'), '')), ''),
                NULLIF(TRIM(IFNULL(JSON_VALUE(p_data, '$.nominee_relation'), '')), ''),
                NULLIF(TRIM(IFNULL(JSON_VALUE(p_data, '$.nominee_mobile'), '')), ''),
                'Active', v_branch, v_location, TRIM(IFNULL(JSON_VALUE(p_data, '$.created_by'), '')),
                CURDATE(), CURDATE() + INTERVAL v_duration MONTH);
        SET v_cart_id = LAST_INSERT_ID();
    END IF;

    -- ---- the collections to save, in one shape ----------------------------------------------
    IF v_op IN ('QUICK_JOIN', 'COLLECT_EMI') THEN
        IF v_op = 'COLLECT_EMI' THEN
            -- installment_no is "5" or a range "5-7"; only the number of installments counts, they
            -- are numbered on from those already paid.
            SET v_inst = TRIM(IFNULL(JSON_VALUE(p_data, '$.installment_no'), ''));
            SET v_count = IF(v_inst REGEXP '^[0-9]+-[0-9]+$',
                             GREATEST(CAST(SUBSTRING_INDEX(v_inst, '-', -1) AS SIGNED) - CAST(SUBSTRING_INDEX(v_inst, '-', 1) AS SIGNED) + 1, 1), 1);
            IF v_schno = '' THEN
                SET v_schno = TRIM(IFNULL(JSON_VALUE(p_data, '$.chitno'), ''));
            END IF;
            SET v_amount = IFNULL(NULLIF(JSON_VALUE(p_data, '$.emi_amount'), ''), 0);
            START TRANSACTION;
        END IF;
        SET v_items = JSON_ARRAY(JSON_OBJECT(
            'SchNo', v_schno,
            'Count', v_count,
            'EmiAmount', v_amount,
            'PaymentMode', IFNULL(JSON_VALUE(p_data, '$.payment_mode'), ''),
            'PaymentDetails', IFNULL(JSON_VALUE(p_data, '$.payment_details'), ''),
            'TransactionId', IFNULL(JSON_VALUE(p_data, '$.transaction_id'), ''),
            'AgCode', IFNULL(JSON_VALUE(p_data, '$.agent_code'), ''),
            'AgentName', IFNULL(JSON_VALUE(p_data, '$.agent_name'), ''),
            'Sman', IFNULL(JSON_VALUE(p_data, '$.sman'), ''),
            'SmanCode', IFNULL(JSON_VALUE(p_data, '$.sman_code'), ''),
            'CustomerName', IFNULL(JSON_VALUE(p_data, '$.customer_name'), ''),
            'Remarks', IF(v_op = 'QUICK_JOIN', 'New Join', '')));
        SET v_location = TRIM(IFNULL(JSON_VALUE(p_data, '$.location'), ''));
        IF v_op = 'QUICK_JOIN' THEN
            SET v_old = TRIM(IFNULL(JSON_VALUE(p_data, '$.created_by'), ''));
        ELSE
            SET v_old = TRIM(IFNULL(JSON_VALUE(p_data, '$.collected_by'), ''));
        END IF;
    ELSE
        -- SAVE_COLLECTION_BATCH
        SET v_items = IFNULL(JSON_EXTRACT(p_data, '$.items'), '[]');
        SET v_default_mode = IFNULL(NULLIF(UPPER(TRIM(JSON_VALUE(p_data, '$.default_payment_mode'))), ''), 'CASH');
        SET v_old = TRIM(IFNULL(JSON_VALUE(p_data, '$.collected_by'), ''));
        START TRANSACTION;
    END IF;

    -- ---- collect: one payment row per installment, the account's counters move on ----------
    SET v_items_n = IFNULL(JSON_LENGTH(v_items), 0);
    IF v_items_n = 0 THEN
        SET v_err = 'No items in collection batch.';
    END IF;
    SET v_i = 0;
    coll: WHILE v_i < v_items_n AND v_err IS NULL DO
        SET i_schno = UPPER(TRIM(IFNULL(JSON_VALUE(v_items, CONCAT('$[', v_i, '].SchNo')), '')));
        SET i_count = GREATEST(IFNULL(NULLIF(JSON_VALUE(v_items, CONCAT('$[', v_i, '].Count')), ''), 1), 1);
        SET i_amount = IFNULL(NULLIF(JSON_VALUE(v_items, CONCAT('$[', v_i, '].EmiAmount')), ''), 0);
        SET i_mode = IFNULL(NULLIF(UPPER(TRIM(JSON_VALUE(v_items, CONCAT('$[', v_i, '].PaymentMode')))), ''), v_default_mode);
        SET i_details = TRIM(IFNULL(JSON_VALUE(v_items, CONCAT('$[', v_i, '].PaymentDetails')), ''));
        SET i_txn = TRIM(IFNULL(JSON_VALUE(v_items, CONCAT('$[', v_i, '].TransactionId')), ''));
        SET i_agcode = UPPER(TRIM(IFNULL(JSON_VALUE(v_items, CONCAT('$[', v_i, '].AgCode')), '')));
        SET i_agname = TRIM(IFNULL(JSON_VALUE(v_items, CONCAT('$[', v_i, '].AgentName')), ''));
        SET i_sman = TRIM(IFNULL(JSON_VALUE(v_items, CONCAT('$[', v_i, '].Sman')), ''));
        SET i_sman_code = TRIM(IFNULL(JSON_VALUE(v_items, CONCAT('$[', v_i, '].SmanCode')), ''));
        SET i_remarks = TRIM(IFNULL(JSON_VALUE(v_items, CONCAT('$[', v_i, '].Remarks')), ''));
        SET i_cname = TRIM(IFNULL(JSON_VALUE(v_items, CONCAT('$[', v_i, '].CustomerName')), ''));

        SET c_cart_id = (SELECT cart_id FROM scheme_cart
                         WHERE i_schno <> '' AND (schno = i_schno OR chitno = i_schno)
                         ORDER BY (schno = i_schno) DESC, cart_id LIMIT 1);
        IF c_cart_id IS NULL THEN
            SET v_err = CONCAT('Scheme Account [', i_schno, '] not found!');
            LEAVE coll;
        END IF;
        SELECT c.schno, c.chitno, c.egcode, c.status, c.paid_installments, c.total_installments, c.agcode,
               c.agent_name, cl.customer_name
        INTO c_schno, c_chitno, c_egcode, c_status, c_paid, c_total, c_agcode, c_agname, c_cname
        FROM scheme_cart c JOIN scheme_clients cl ON cl.client_id = c.client_id
        WHERE c.cart_id = c_cart_id FOR UPDATE;
        IF c_status IN ('Closed', 'Matured') THEN
            SET v_err = CONCAT('Scheme [', c_schno, '] is ', c_status, '. No more EMI allowed.');
            LEAVE coll;
        END IF;
        IF c_paid + i_count > c_total THEN
            SET v_err = IF(c_paid >= c_total,
                           CONCAT('Scheme [', c_schno, '] has already completed all ', c_total, ' installments.'),
                           CONCAT('Scheme [', c_schno, '] has only ', c_total - c_paid, ' installment(s) left.'));
            LEAVE coll;
        END IF;
        IF i_amount <= 0 THEN
            SET v_err = CONCAT('EMI amount for scheme [', c_schno, '] must be greater than zero.');
            LEAVE coll;
        END IF;

        SET i_each = ROUND(i_amount / i_count, 2);
        SET v_receipt = '';
        SET v_k = 1;
        WHILE v_k <= i_count DO
            INSERT INTO scheme_payments (receipt_no, cart_id, schno, chitno, egcode, customer_name, installment_no,
                                         emi_amount, payment_mode, payment_details, transaction_id, agcode,
                                         agent_name, sman, sman_code, remarks, branch, location, collected_by)
            VALUES (v_receipt, c_cart_id, c_schno, c_chitno, c_egcode, IF(i_cname = '', c_cname, i_cname),
                    c_paid + v_k, IF(v_k = i_count, i_amount - i_each * (i_count - 1), i_each),
                    i_mode, i_details, i_txn, IF(i_agcode = '', c_agcode, i_agcode),
                    IF(i_agcode = '', c_agname, NULLIF(i_agname, '')), i_sman, i_sman_code,
                    NULLIF(i_remarks, ''), v_branch, v_location, v_old);
            IF v_k = 1 THEN
                SET v_pid = LAST_INSERT_ID();
                SET v_receipt = CONCAT('SR', IF(v_pid >= 1000000, v_pid, LPAD(v_pid, 6, '0')));
                UPDATE scheme_payments SET receipt_no = v_receipt WHERE payment_id = v_pid;
            END IF;
            SET v_k = v_k + 1;
        END WHILE;
        UPDATE scheme_cart
        SET paid_installments = c_paid + i_count,
            total_paid_amount = total_paid_amount + i_amount,
            status = IF(c_paid + i_count >= c_total, 'Matured', status)
        WHERE cart_id = c_cart_id;

        IF v_first_receipt = '' THEN
            SET v_first_receipt = v_receipt;
        END IF;
        SET v_saved = v_saved + 1;
        SET v_total_amount = v_total_amount + i_amount;
        SET v_i = v_i + 1;
    END WHILE coll;

    IF v_err IS NOT NULL THEN
        ROLLBACK;
        IF v_op = 'SAVE_COLLECTION_BATCH' THEN
            SELECT 'ERROR' AS Status, v_err AS Message, 0 AS saved_count, 0 AS total_amount;
            LEAVE main;
        END IF;
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_err;
    END IF;
    COMMIT;

    IF v_op = 'QUICK_JOIN' THEN
        SELECT 'SUCCESS' AS Status, CONCAT('Joined scheme ', v_scheme, ' as account ', v_schno, '.') AS Message,
               v_schno AS schno, v_chitno AS chitno, v_egcode AS egcode, v_first_receipt AS receipt_no,
               v_client_id AS client_id, v_cart_id AS cart_id;
    ELSEIF v_op = 'COLLECT_EMI' THEN
        SELECT 'SUCCESS' AS Status, 'EMI collected.' AS Message, v_first_receipt AS receipt_no,
               v_total_amount AS total_amount;
    ELSE
        SELECT 'SUCCESS' AS Status, 'Batch saved successfully.' AS Message, v_saved AS saved_count,
               v_total_amount AS total_amount;
    END IF;
END$$
DELIMITER ;
