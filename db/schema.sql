-- What IPAdmissionBLL.GetDischargeStatus reads: one row for each discharge request, each status
-- step's time left null until that step is done. The page reads the columns by these names.
CREATE TABLE IF NOT EXISTS discharge_request (
    ho_code text,
    pt_no text,
    ptc_ptname text,
    ip_no text,
    doc_name text,
    bed_no text,
    nsc_desc text,
    PlanningDate timestamp,
    ReasonCode text,
    disch_reason text,
    req_date timestamp,
    MedicineReturnRequest timestamp,
    MedicineReturnFinalised timestamp,
    DischargeMedicine timestamp,
    DischargeMedicineBilled timestamp,
    DischargeSummaryFinalised timestamp,
    DischargeInitiated timestamp,
    BillGenerated timestamp,
    BillReceipt timestamp,
    RoomCleanRequest timestamp,
    RoomReady timestamp,
    DisBillNo text,
    DisBillMode text,
    DisBillSerial text
);
