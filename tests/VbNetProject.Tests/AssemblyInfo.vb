<Assembly: Apartment(Threading.ApartmentState.STA)>
