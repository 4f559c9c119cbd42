-- The report's data: each order's date, region and sales amount.
CREATE TABLE orders (
    order_id   serial PRIMARY KEY,
    order_date date NOT NULL,
    region     text NOT NULL CHECK (region IN ('Eastern', 'Western', 'Southern', 'Northern')),
    sales      numeric(10,2) NOT NULL
);

INSERT INTO orders (order_date, region, sales) VALUES
    ('1996-01-10', 'Eastern', 100.00),
    ('1996-01-20', 'Eastern', 50.00),
    ('1996-01-15', 'Western', 200.00),
    ('1996-02-05', 'Southern', 300.00),
    ('1996-04-12', 'Northern', 400.00),
    ('1996-05-03', 'Eastern', 150.00),
    ('1996-05-25', 'Western', 250.00),
    ('1996-08-08', 'Southern', 125.50),
    ('1996-11-30', 'Northern', 75.25),
    ('1996-12-01', 'Eastern', 60.00),
    ('1997-02-14', 'Western', 500.00),
    ('1997-02-20', 'Western', 20.00),
    ('1997-03-03', 'Northern', 80.00),
    ('1997-06-18', 'Southern', 90.00),
    ('1997-07-07', 'Eastern', 310.00),
    ('1997-10-10', 'Northern', 45.00),
    ('1997-10-11', 'Southern', 55.00),
    ('1998-01-05', 'Southern', 700.00),
    ('1998-03-15', 'Eastern', 35.00),
    ('1998-04-01', 'Western', 65.00),
    ('1998-04-22', 'Northern', 15.00),
    ('1998-09-09', 'Eastern', 220.00),
    ('1998-12-24', 'Western', 18.75);
