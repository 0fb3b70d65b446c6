' Business and lodging kinds for structured data, with LocalBusiness as the zero default.
Namespace Controls.StructuredData
    Public Enum LocalBusinessType
        LocalBusiness
        Accommodation
        Apartment
        BedAndBreakfast
        Campground
        Hostel
        Hotel
        Motel
        Resort
        TouristAttraction
    End Enum
End Namespace
