using System;
using System.Xml;

namespace GartaZo
{
/// <summary>
/// Contains the contact details of an account holder
/// </summary>
    public class ContactInfo
    {
        private string firstName;
        private string lastName;
        private string middleInitial;
        private string phoneNumber;
        private string emailAddress;
        private EmailFormat emailFormat;
        private string addressLine1;
        private string addressLine2;
        private string city;
        private string state;
        private Countries country;
        private string postalCode;

        /// <summary>
        /// Gets the first name
        /// </summary>
        public string FirstName
        {
            get
            {
                return firstName;
            }
        }

        /// <summary>
        /// Gets the last name
        /// </summary>
        public string LastName
        {
            get
            {
                return lastName;
            }
        }

        /// <summary>
        /// Gets the middle inital
        /// </summary>
        public string MiddleInitial
        {
            get
            {
                return middleInitial;
            }
        }

        /// <summary>
        /// Gets the phone number
        /// </summary>
        public string PhoneNumber
        {
            get
            {
                return phoneNumber;
            }
        }

        /// <summary>
        /// Gets the email address
        /// </summary>
        public string EmailAddress
        {
            get
            {
                return emailAddress;
            }
        }

        /// <summary>
        /// gets the email format
        /// </summary>
        public EmailFormat EmailFormat
        {
            get
            {
                return emailFormat;
            }
        }

        /// <summary>
        /// Gets the first part of the address
        /// </summary>
        public string AddressLine1
        {
            get
            {
                return addressLine1;
            }
        }

        /// <summary>
        /// Gets the second part of the address
        /// </summary>
        public string AddressLine2
        {
            get
            {
                return addressLine2;
            }
        }

        /// <summary>
        /// Gets the city
        /// </summary>
        public string City
        {
            get
            {
                return city;
            }
        }

        /// <summary>
        ///Gets the state 
        /// </summary>
        public string State
        {
            get
            {
                return state;
            }
        }
        /// <summary>
        /// Gets the country constant
        /// </summary>
        public Countries Country
        {
            get
            {
                return country;
            }
        }
        /// <summary>
        /// Gets the Postal code
        /// </summary>
        public string PostalCode
        {
            get
            {
                return postalCode;
            }
        }

        /// <summary>
        /// Every listed child element is required; any missing element makes reading InnerText
        /// throw a null reference exception.
        /// </summary>
        internal ContactInfo(XmlNode data)
        {
            firstName = data.SelectSingleNode("FirstName").InnerText;
            lastName = data.SelectSingleNode("LastName").InnerText;
            middleInitial = data.SelectSingleNode("MiddleInitial").InnerText;
            phoneNumber = data.SelectSingleNode("PhoneNumber").InnerText;
            emailAddress = data.SelectSingleNode("EmailAddress").InnerText;
            // The match is case-insensitive, so "html" or "HTML" both map to the same member; a
            // name that is not in the enum throws ArgumentException.
            emailFormat = (EmailFormat)Enum.Parse(typeof(EmailFormat), data.SelectSingleNode("EmailFormat").InnerText, true);
            addressLine1 = data.SelectSingleNode("AddressLine1").InnerText;
            addressLine2 = data.SelectSingleNode("AddressLine2").InnerText;
            city = data.SelectSingleNode("City").InnerText;
            state = data.SelectSingleNode("State").InnerText;
            // The country is read from its numeric ID, not its name. Any integer is cast without
            // checking, so an ID with no matching Countries member still gives a value.
            country = (Countries)int.Parse(data.SelectSingleNode("CountryID").InnerText);
            postalCode = data.SelectSingleNode("PostalCode").InnerText;
        }
    }
 
    /// <summary>
    /// Holds the username and contact details read from an account reply.
    /// </summary>
    public class AccountInfo
    {
        private string userName;
        private ContactInfo contactInfo;
        
        /// <summary>
        /// Gets the Username associated with the account
        /// </summary>
        public string UserName
        {
            get
            {
                return userName;
            }
        }

        public ContactInfo ContactInfo
        {
            get
            {
                return contactInfo;
            }
        }
            /// <summary>
            /// Converts the stored XML into the needed information
            /// </summary>
            /// <param name="accountData"></param>
            internal AccountInfo(XmlNode accountData)
            {
                // The element name is "Username" with a lowercase n, unlike the property name.
                this.userName = accountData.SelectSingleNode("Username").InnerText;
                // Needs a Contact child; a null node passed on here fails when ContactInfo reads
                // its fields.
                this.contactInfo = new ContactInfo(accountData.SelectSingleNode("Contact"));
            }

    }
}
