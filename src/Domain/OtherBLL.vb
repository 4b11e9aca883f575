Namespace Cylaza.Sysatro.CAS.Domain

    Public Class HospitalBLL

        ''' <summary>
        ''' The hospital's own row.
        ''' </summary>
        Public Function RetrieveAsDt() As DataTable
            Return Query("select ho_name as ""HospitalName"", ho_address1 as ""HospitalAddress1"", ho_address2 as ""HospitalAddress2"", " &
                         "ho_address3 as ""HospitalAddress3"", ho_address4 as ""HospitalAddress4"", ho_phone as ""HospitalPhone"", " &
                         "ho_email as ""HospitalEmail"" from hospital order by ho_code")
        End Function

    End Class

    Public Class DoctorBLL

        ''' <summary>
        ''' The doctors matching condition, SQL on the doctor table under alias A.
        ''' </summary>
        Public Function GetDatatable(ByVal condition As String, ByVal a As String, ByVal b As String, ByVal c As String) As DataTable
            Return Query("select A.doc_name as ""DocName"", A.doc_qualification as ""DocQualification"", " &
                         "A.doc_speciality as ""DocSpeciality"" from doctor A where " & condition)
        End Function

    End Class

    Public Class AllergiesBLL

        ''' <summary>
        ''' At most count of the patient's allergies: kind "D" drug allergies, "X" other allergies.
        ''' </summary>
        Public Function RetrieveAsDt(ByVal ptNo As String, ByVal count As Integer, ByVal kind As String) As DataTable
            Dim columns As String = If(kind = "D", "al_generic as ""GenericName"", al_medicine as ""MedicineItem""",
                                       "al_type as ""ALGYTYPE"", al_other as ""OtherAllergy""")
            Return Query("select " & columns & " from allergy where pt_no = @p0 and al_kind = @p1 order by al_id limit @p2", ptNo, kind, count)
        End Function

    End Class

    Public Class LabResultBLL

        ''' <summary>
        ''' The stored signature images of one kind ("D"c doctors), by code.
        ''' </summary>
        Public Function GetLabTechnicianSignatures(ByVal kind As Char) As DataTable
            Return Query("select sg_code as ""DO_CODE"", sg_image as ""SIG"" from signature where sg_kind = @p0", CStr(kind))
        End Function

    End Class

End Namespace
