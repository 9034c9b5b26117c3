''' <summary>
''' Types declared inside a Module are promoted to the namespace, so these classes can be named
''' without a Defclass prefix.
''' </summary>
Module Defclass


#Region "Action Response"
    ' status
    Public Class astro_info
        ''' <summary>
        ''' This is a separate shape from astro_reponse. It carries the calibration, tags and
        ''' objects without the submission or job fields.
        ''' </summary>
        Public Property status As String
        ' machine_tags
        Public Property machine_tags As String()
        ' calibration
        Public Property calibration As astro_calib
        ' tags
        Public Property tags As String()
        ' original_filename
        Public Property original_filename As String
        ' objects_in_field
        Public Property objects_in_field As String()
    End Class
#End Region

#Region "Upload and Login Request"
    ' request_session
    Public Class request_session
        ' apikey
        Public Property apikey As String
    End Class

    ''' <summary>
    ''' This starts as an empty string rather than Nothing, so it can be read before a login reply
    ''' arrives.
    ''' </summary>
    Public Class work_status
        ' session string
        Public Property [session] As String = ""
    End Class

#End Region

#Region "Upload Request"
    ' request_upload
    Public Class request_upload

        '========================================================================
        ' allow_commercial_use (optional, default="d") Whether you grant commercial 
        ' rights to other users for your uploaded image. Valid entries: 'y' (commercial 
        ' use is okay), 'n' (no commercial use), 'd' (server default).
        '========================================================================
        Public Property allow_commercial_use As String = ""
        '========================================================================
        ' session <session key> (optional, either this or an 
        'apikey is required) Session key, as received when logging in via the API.
        '========================================================================
        Public Property [session] As String = ""
        '========================================================================
        ' upload "file string" (either this or a url is required) A multipart upload S
        ' hould be used for the file to be uploaded.
        '========================================================================
        Public Property upload As String = ""
        '========================================================================
        ' setting then 'url' (either this or an upload is required) A string of a url to be downloaded by the system.
        '========================================================================
        Public Property url As String = ""
        '========================================================================
        ' "wait": if set to True then the wcs, kmz file "file string" is the result,
        ' otherwise in JSON format, with 'done' parameter set to False unless the
        ' process has completed. (So even if wait = True you need to check for done==True 
        ' to indicate the process has completed before downloading the wcs &|kmz files.
        '========================================================================
        Public Property wait As String = ""
        '========================================================================
        ' make_wcs  (optional, default=False)
        '  if set to True then the wcs file "file string" is the result
        '========================================================================
        Public Property wcs As String = ""
        '========================================================================
        ' make_kmz (optional, default=False)
        '   if set to True then the kml file "file string" is the result
        '========================================================================
        Public Property kmz As String = ""
        '========================================================================
        ' 'upload_url' (like "upload" but retrieve from specified URL) (optional, default=None)
        '========================================================================
        Public Property upload_url As String = ""
        ''' <summary>
        ''' Like the other string options, this starts empty instead of carrying a server value such
        ''' as 'y' or 'n'.
        ''' </summary>
        Public Property publicly_visible As String = ""
        '========================================================================
        ' allow_modifications (optional, default="d") Whether you grant modification 
        'rights to other users for your uploaded image. Valid entries: 'y' 
        '(modifications, such as cropping, are allowed), 'n' (no modifications). 
        'For 'y' and 'd', "Derivative Works" permission is required.
        '========================================================================
        Public Property allow_modifications As String = ""
        '========================================================================
        ' scale_units  (optional, default="degwidth") 
        'Units in which the following four quantities are given:
        '    'arcsecperpix' - arcseconds per pixel
        '    'arcminwidth' - width of the image, in arcminutes
        '    'degwidth' - width of the image, in degrees
        '    'focalmm' - for a 35mm camera, the focal length of the lens, in millimeters. 
        '========================================================================
        Public Property scale_units As String = ""          ' optional, default="degwidth"
        '========================================================================
        ' scale_type (optional, default="ul") Image scale in which the following two
        ' quantities are given:
        '     "ul" (upper and lower bounds) - set scale_lower and scale_upper
        '     "ev" (estimated value, with error bounds) - set scale_est, scale_err 
        'with a percentage
        '========================================================================
        Public Property scale_type As String = ""           ' optional, default="ul"
        ''' <summary>
        ''' -99999 lies outside every range given for these numbers. A Single cannot hold Nothing,
        ''' so this value stands for "not set". The trailing comments give the server's defaults,
        ''' not this value.
        ''' </summary>
        Public Property scale_lower As Single = -99999      ' optional, default=0.1
        Public Property scale_upper As Single = -99999      ' optional, default=180.0
        Public Property scale_est As Single = -99999        ' optional, default=0.0
        Public Property scale_err As Single = -99999        ' optional, default=20.0
        '========================================================================
        ' center_ra  (optional, default=None)  field center of image  [floating point 
        'value in degrees, between 0 and 360]  
        'center_dec  (optional, default=None)  field center of image  [floating point value in degrees, between -90 and 90]  
        'radius  (optional, default=None)  'search radius from the field center given by (ra, dec), in degrees  [floating point value in degrees, between 0 and 180]  
        '========================================================================
        Public Property center_ra As Single = -99999        ' optional, default=None
        ''' <summary>
        ''' The valid range is -90 to 90, so the -99999 marker can never be taken for a real
        ''' declination.
        ''' </summary>
        Public Property center_dec As Single = -99999       ' optional, default=None
        ''' <summary>
        ''' The valid range is 0 to 180 degrees and is measured from center_ra and center_dec.
        ''' Setting it only makes sense together with those two.
        ''' </summary>
        Public Property radius As Single = -99999           ' optional, default=None
        '========================================================================
        ' parity (optional, default=2) Default is to try both possibilities. 
        ' Parity (or "handedness") of the image: 0 = Positive, 1 = Negative, 
        ' 2 = Try both.
        '========================================================================
        Public Property parity As String = ""
        '========================================================================
        ' downsample_factor (optional, default=None)  'Downsample the image by this 
        'rawint  (optional, default=8200)  'integer identifying email address 
        'tweak_order  (optional, default=2)  SIP distortion order
        ' (default: 2)  'crpix_center  (optional, default=None)  
        '========================================================================
        Public Property downsample_factor As Single = -99999
        ''' <summary>
        ''' Like the other numeric hints, this starts at the -99999 marker and not at the server
        ''' default of 2.
        ''' </summary>
        Public Property tweak_order As Single = -99999
        ''' <summary>
        ''' This is a String, so the integer -99999 becomes the text "-99999" rather than a number
        ''' like its neighbours.
        ''' </summary>
        Public Property crpix_center As String = -99999
        Public Property positional_error As Single = -99999

    End Class

    ' astrobin_response
    ' status
    Public Class astro_reponse
        ''' <summary>
        ''' This one class covers login, upload, submission and job replies, so any single reply
        ''' fills only some of these fields. The error text is declared under two spellings,
        ''' errormessage and error_message.
        ''' </summary>
        Public Property status As String
        '    errormessage
        Public Property errormessage As String
        '    error_message
        Public Property error_message As String
        '    message
        Public Property message As String
        '    session
        Public Property session As String
        '    subid
        Public Property subid As String
        '    hash
        Public Property hash As String
        '    processing_started
        Public Property processing_started As String
        '    processing_finished
        Public Property processing_finished As String
        '    job_calibrations
        Public Property job_calibrations As Integer()
        '    jobs
        Public Property jobs As Integer()
        '    user
        Public Property user As Integer
        '    user_images
        Public Property user_images As Integer()
        '    image_ids
        Public Property image_ids As Integer()
        ''' <summary>
        ''' Here parity, orientation, pixscale, radius, ra and dec are text. The same values inside
        ''' calibration are typed as Single.
        ''' </summary>
        Public Property parity As String
        '    orientation
        Public Property orientation As String
        '    calibration
        Public Property calibration As astro_calib
        '    pixscale
        Public Property pixscale As String
        '    radius
        Public Property radius As String
        '    ra
        Public Property ra As String
        '    dec
        Public Property dec As String
        '    tags
        Public Property tags As String()
        '    machine_tags
        Public Property machine_tags As String()
        '    objects_in_field
        Public Property objects_in_field As String()
        '    original_filename
        Public Property original_filename As String
        '    'duration'
        Public Property duration As String
    End Class

    ' astro_calibration
    ' parity:        -1.00111
    Public Class astro_calib
        ' orientation:   179.948
        ' pixscale:      1.1296
        ' radius:        1.61995
        ' Right Ascension: 244.401
        ' Declination:     40.0133
        ' parity:        -1.00111
        Public Property parity As Single
        ''' <summary>
        ''' A Single keeps about 7 significant digits. At ra 244.401 the step between values is
        ''' 2^-16 degrees, about 0.055 arcseconds, which is the finest position this class can hold.
        ''' </summary>
        Public Property orientation As Single
        Public Property pixscale As Single
        Public Property radius As Single
        ''' <summary>
        ''' ra and dec are in degrees, on the same 0 to 360 and -90 to 90 scales as center_ra and
        ''' center_dec.
        ''' </summary>
        Public Property ra As Single
        Public Property dec As Single
    End Class

    ''' <summary>
    ''' This holds only the jobs_caliba integer list.
    ''' </summary>
    Public Class job_caliba
        Public Property jobs_caliba As Integer()
    End Class

#End Region

End Module
